' Builds the outgoing carrier files for shipping documents (DDT) and a printable bordereau. The
' VAT routine reads the carrier's settings from a hashtable and finds the pending send record for
' that carrier in dt_bartoliniddt. It then either appends to the archived file of the wanted
' document type or creates a new one, writes fixed-width records for each DDT, stores the result
' in the document archive and deletes the local copy. The VAC routine reads the same pending
' record, gathers flagged header notes and attaches them to the carrier document. Every routine
' catches all exceptions, logs them with the current user and reports failure through its return
' value.
Imports System.IO
Imports Siberix.Report
Imports System.Math
Imports System.Text
Partial Public Class ReportFileVettori
    ''' <summary>
    ''' Returns True once the file is written and archived. Any failure, including the explicit er_
    ''' exceptions raised for missing data, is logged and gives False. ListaKddt is a
    ''' comma-separated list of DDT keys, and each key produces zero or more records depending on
    ''' the flags read from HashPAElemento. Archive and DDT writes use the passed connections and
    ''' transactions.
    ''' </summary>
    Public Function GeneraFileVAT(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ObjForn As FunzioniElementi.AnagraficaElementi, ByVal ListaKddt As String, ByVal VettoreRif As String, ByVal HashPAElemento As Hashtable, ByVal AccodaDataNomeFile As Boolean, ByVal DataNomeFile As String) As Boolean
        ' Declared outside the Try so the Catch can close the writer and release the file handle
        ' when a step fails midway.
        Dim sw As StreamWriter = Nothing
        Try
            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim FunzioniParametriAggiuntivi As New FunzioniParametriAggiuntivi(Login)
            Dim FunzioniEtichette As New FunzioniEtichette(Login)
            Dim TipoEtichetta As FunzioniEtichette.TipoEtichetta
            TipoEtichetta = FunzioniEtichette.TipoEtichetta.Lorrenix_DDTVEN
            ' Picks which label type feeds the E records; a hard-coded company code switches to
            ' its own label type.
            If Login.Azienda = "TORDELIX" Then TipoEtichetta = FunzioniEtichette.TipoEtichetta.TORDELIX_DDTVen
            '-recupero parametri caricamento
            Dim IDTipoDocumento As String = ""
            Dim IDEstensioneFile As String = ""
            Dim CodiceFornitore As Integer = 0
            Dim CodiceFornitureParteneza As String = ""
            Dim CodiceClienteEmittente As String = ""
            Dim GestioneTrackingFlussiFinanziari As Boolean = False
            Dim GestioneCellulareDestinatario As Boolean = False
            Dim GestioneMailDestinatario As Boolean = False
            Dim GestioneNomePDF As Boolean = False
            Dim GestioneNomeReferenteDestinatario As Boolean = False
            Dim GestionePinCode As Boolean = False
            Dim GestioneTelefonoDestinatario As Boolean = False
            ' Holds the PINCODE setting. It is a single value for the whole run, so every DDT gets
            ' the same Y record.
            Dim ValoreArchivio As String = ""

            Dim BuffIDFile As Integer = 0
            Dim BuffIDFornitore As Integer = 0
            ' Ends as either the archive key of an existing document to append to, or 0 when a new
            ' file must be saved. Later branches compare it with Nothing, which for an Integer
            ' means 0.
            Dim BuffProgInvio As Integer = 0
            Dim DataInvio As String = ""
            Dim ListaDocumenti As String = ""
            Dim NotaOrdinativoCli As Decimal = 0
            Dim CliPerDest As String = ""
            Dim CliDestinazione As String = ""
            Dim TelefonoCliDestinazione As String = ""
            Dim EMailCliDestinazione As String = ""

            Dim testata As New FunzioniDDTVendita.TestataDDTVendita

            ' Acts only as a guard: the carrier must have financial parameters or the run stops.
            ' The fetched values are not used further.
            If FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBDataRead, (VettoreRif & "").Trim).Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaParametriFinanziariDaElemento_" & (VettoreRif & "").Trim)
            Dim Anagrafica As New FunzioniElementi.AnagraficaElementi
            Dim ListaNoteCliente As ArrayList = Nothing
            ' Never changed afterwards, so the two-digit sequence field of every record is written
            ' as 00.
            Dim ProgressivoRigaPrecedente As Integer = 0


            ' Keys are trimmed before matching, and unknown keys are ignored. The Boolean flags
            ' are assigned straight from the value, so a value VB cannot convert to Boolean throws
            ' and the method returns False.
            If Not HashPAElemento Is Nothing Then
                For Each oggetto In HashPAElemento
                    Select Case (oggetto.key & "").trim
                        Case "TIPODOCVAT"
                            IDTipoDocumento = (oggetto.value & "").trim
                        Case "ESTFILE"
                            IDEstensioneFile = (oggetto.value & "").trim
                        Case "FILIALEPARTENZA"
                            CodiceFornitureParteneza = (oggetto.value & "").trim
                        Case "CODCLIEMITTENTE"
                            CodiceClienteEmittente = (oggetto.value & "").trim
                        Case "AGGTRACFLUSSIFIN"
                            GestioneTrackingFlussiFinanziari = oggetto.value
                        Case "AGGCELLDESTSMS"
                            GestioneCellulareDestinatario = oggetto.value
                        Case "AGGMAILDESTXALERT"
                            GestioneMailDestinatario = oggetto.value
                        Case "AGGNOMEPDF"
                            GestioneNomePDF = oggetto.value
                        Case "AGGNOMINATIVOREFERENTE"
                            GestioneNomeReferenteDestinatario = oggetto.value
                        Case "AGGPINCODE"
                            GestionePinCode = oggetto.value
                        Case "AGGTELDESTINATARIO"
                            GestioneTelefonoDestinatario = oggetto.value
                        Case "PINCODE"
                            ValoreArchivio = (oggetto.value & "").trim
                    End Select
                Next
            End If
            ' The defaults apply when the setting is missing or blank.
            If (IDTipoDocumento & "").Trim = "" Then IDTipoDocumento = "BARVAT"
            If (IDEstensioneFile & "").Trim = "" Then IDEstensioneFile = ".txt"
            Dim NomeFile As String = "FNVAT00R"
            ' With AccodaDataNomeFile set and DataNomeFile "X", the name becomes FNVAT00R_X.txt
            ' under the default extension; otherwise it is FNVAT00R.txt.
            If AccodaDataNomeFile Then NomeFile = NomeFile & "_" & DataNomeFile
            NomeFile = NomeFile & IDEstensioneFile

            ' Local working path. It is replaced by the archive path when an existing document of
            ' the configured type is found.
            Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & (NomeFile & "")


            ' Selects the pending send record for this carrier: not yet sent, no state, and either
            ' no company or the current one.
            Dim SelectText As String = "SELECT * FROM dt_bartoliniddt " & _
                              "where " & _
                              "(DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND " & _
                              "(STATO IS NULL OR STATO = '') AND " & _
                              "INVIATO=0 AND VETTORERIF=?"
            Dim SelectCommand As New Odbc.OdbcCommand(SelectText, DBData, DBDataTran)
            SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            SelectCommand.Parameters.AddWithValue("@VETTORERIF", (VettoreRif & "").Trim)
            Dim DAAnagTemp As New Odbc.OdbcDataAdapter(SelectCommand)
            Dim DTAnagTemp As New DataTable
            DAAnagTemp.Fill(DTAnagTemp)
            ' When several rows match, each one overwrites the previous values, so the last row
            ' returned wins. With no rows, ListaDocumenti stays empty and a new file is created.
            For Each Riga In DTAnagTemp.Rows
                BuffProgInvio = Riga.Item("CHIAVE")
                DataInvio = Riga.Item("LISTADDT")
                ListaDocumenti = Riga.Item("LISTADOC")
            Next

            'se il documento esiste già lo risovrascrive
            Dim Documento As New FunzioniDocumentale.DocumentProperty
            Dim ObjDocumento As New FunzioniDocumentale.DocumentProperty
            If (ListaDocumenti & "").Trim <> "" Then
                ' LISTADOC holds comma-separated archive keys, and a non-numeric entry makes
                ' Integer.Parse throw. Among documents of the configured type, the last one in the
                ' list is kept.
                Dim ArrayListaDOC As String() = ListaDocumenti.Split(",")
                For Each Chiave As String In ArrayListaDOC
                    Documento = FunzioniDocumentale.ProprietaDocumento(DBData, DBDataTran, Integer.Parse(Chiave))
                    If Documento.TipoDocumento = IDTipoDocumento Then ObjDocumento = Documento
                Next
            End If
            Dim objFILE As FileStream
            ' Codice <> Nothing is a nonzero test. For an existing document, its archived file is
            ' fetched locally and opened for Append so new records follow the earlier ones, and
            ' its key replaces the CHIAVE read above. Otherwise a fresh file is created,
            ' truncating any leftover file of the same name.
            If ObjDocumento.Codice <> Nothing Then
                PathFile = FunzioniDocumentale.RecuperaFileFromPWArchivio(ObjDocumento)
                objFILE = New FileStream(PathFile, FileMode.Append, FileAccess.Write)
                BuffProgInvio = ObjDocumento.Codice
            Else
                BuffProgInvio = 0
                objFILE = New FileStream(PathFile, FileMode.Create, FileAccess.Write)
            End If
            ' ASCII encoding writes any non-ASCII character, such as an accented letter in a
            ' description, as a question mark.
            sw = New StreamWriter(objFILE, System.Text.Encoding.ASCII)

            Dim ListaNoteDDT As ArrayList = Nothing

            Dim IndirizzoAlterantivo As New FunzioniElementi.AnagraficaIndirizzo
            Dim DescIndirizzoAlterantivo As String = ""


            ' Only the whole list is trimmed. Spaces after commas stay in each key passed to the
            ' header lookup.
            For Each Ddt As String In ListaKddt.Trim.Split(",")
                testata = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBDataRead, Ddt)
                ' A missing header aborts the whole run, including the records already written for
                ' earlier DDTs.
                If testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Ddt)

                ' Loads the original recipient's registry with its default addresses, which
                ' provide the fallback address below.
                Anagrafica = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, False, False, False, False)
                If (Anagrafica.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & testata.IntestatarioOriginale)

                DescIndirizzoAlterantivo = ""
                ListaNoteDDT = FunzioniEtichette.RecuperaEtichette_DaRiferimento_ConTipoEtichetta(DBDataRead, FunzioniEtichette.TipoRiferimento.DDTVendita, Ddt, 0, TipoEtichetta, "")
                If Not ListaNoteDDT Is Nothing AndAlso Not ListaNoteDDT Is DBNull.Value AndAlso ListaNoteDDT.Count > 0 Then
                    For Each RigheNote As FunzioniEtichette.Etichetta In ListaNoteDDT
                        ' Every record starts with the same 29-character prefix: two spaces, the
                        ' emitter client code zero-padded to 7, a space, the departure branch
                        ' padded to 3, a space, the first four characters of the DDT date, a
                        ' space, the sequence 00, a space, and the DDT number without DT padded to
                        ' 7. A one-character record type and its payload follow.
                        CliDestinazione = ""
                        CliDestinazione = CliDestinazione & " "
                        ' Example: code 1234 becomes 0001234 and number DT45 becomes 0000045.
                        ' PadLeft never truncates, so a longer value shifts every later field.
                        CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                        CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                        ' Substring(0, 4) throws if the date text is shorter than four characters.
                        CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                        CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                        CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                        CliDestinazione = CliDestinazione & "E"
                        ' E record: the label's QR key padded to 35. A longer key is not cut.
                        CliDestinazione = CliDestinazione & RigheNote.ChiaveQr.ToString.PadRight(35, " ")
                        sw.WriteLine(CliDestinazione)
                    Next
                End If

                IndirizzoAlterantivo = New FunzioniElementi.AnagraficaIndirizzo
                ' An explicit alternative address on the header takes priority, and a non-numeric
                ' value makes Integer.Parse throw. Otherwise the recipient's first address is
                ' used. If neither exists, Codice stays 0 and no A, B, I, J or S records are
                ' written.
                If (testata.IndirizzoAlternativo & "").Trim <> "" AndAlso Integer.Parse(testata.IndirizzoAlternativo & "") > 0 Then
                    IndirizzoAlterantivo = FunzioniElementi.PrelevaAnagraficaIndirizzo(DBDataRead, testata.IndirizzoAlternativo)
                    If IndirizzoAlterantivo.Codice <= 0 Then Throw New Exception("er_IndirizzoAlternativo")
                ElseIf Not Anagrafica.Indirizzi Is Nothing AndAlso Anagrafica.Indirizzi.Count > 0 Then
                    IndirizzoAlterantivo = Anagrafica.Indirizzi(0)
                End If

                If IndirizzoAlterantivo.Codice > 0 Then
                    If GestioneNomeReferenteDestinatario Then
                        If (IndirizzoAlterantivo.Descrizione & "").Trim <> "" Then
                            CliDestinazione = ""
                            CliDestinazione = CliDestinazione & " "
                            CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                            CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                            CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                            CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & "A"
                            ' A record: the address description, cut or padded to exactly 35
                            ' characters.
                            If (IndirizzoAlterantivo.Descrizione & "").Trim.ToString.Length > 35 Then
                                CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.Descrizione & "").Trim.ToString.Substring(0, 35)
                            Else
                                CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.Descrizione & "").Trim.ToString.PadRight(35, " ")
                            End If
                            sw.WriteLine(CliDestinazione)
                        End If
                    End If

                    If GestioneTelefonoDestinatario Then
                        If (IndirizzoAlterantivo.Telefono & "").Trim <> "" Then
                            CliDestinazione = ""
                            CliDestinazione = CliDestinazione & " "
                            CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                            CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                            CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                            CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & "B"
                            ' B record: the phone is cut to 16 characters, and the field is then
                            ' padded to 35.
                            If (IndirizzoAlterantivo.Telefono & "").Trim.ToString.Length > 16 Then
                                CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.Telefono & "").Trim.ToString.Substring(0, 16).ToString.PadRight(35, " ")
                            Else
                                CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.Telefono & "").Trim.ToString.PadRight(35, " ")
                            End If
                            sw.WriteLine(CliDestinazione)
                        End If
                    End If

                    If GestioneMailDestinatario Then
                        If (IndirizzoAlterantivo.EMail & "").Trim <> "" Then
                            CliDestinazione = ""
                            CliDestinazione = CliDestinazione & " "
                            CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                            CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                            CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                            CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                            If (IndirizzoAlterantivo.EMail & "").Trim.Length > 35 Then
                                CliDestinazione = CliDestinazione & "J"
                                If (IndirizzoAlterantivo.EMail & "").Trim.ToString.Length > 70 Then
                                    CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.EMail & "").Trim.ToString.Substring(0, 70)
                                Else
                                    CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.EMail & "").Trim.ToString.PadRight(70, " ")
                                End If
                            Else
                                CliDestinazione = CliDestinazione & "I"
                                CliDestinazione = CliDestinazione & (IndirizzoAlterantivo.EMail & "").Trim.ToString.PadRight(35, " ")
                            End If
                            sw.WriteLine(CliDestinazione)
                        End If
                    End If

                    If GestioneCellulareDestinatario Then
                        ' The S record reads the address's Fax field. Payload: the number cut or
                        ' padded to 16, then the letters S and N, then padding to 35. A 10-digit
                        ' number gives 10 digits, 6 spaces, SN and 17 spaces.
                        If (IndirizzoAlterantivo.Fax & "").Trim <> "" Then
                            CliDestinazione = ""
                            CliDestinazione = CliDestinazione & " "
                            CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                            CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                            CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                            CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                            CliDestinazione = CliDestinazione & "S"
                            Dim NumCellulare As String = ""
                            If (IndirizzoAlterantivo.Fax & "").Trim.ToString.Length > 16 Then
                                NumCellulare = NumCellulare & (IndirizzoAlterantivo.Fax & "").Trim.ToString.Substring(0, 16)
                            Else
                                NumCellulare = NumCellulare & (IndirizzoAlterantivo.Fax & "").Trim.ToString.PadRight(16, " ")
                            End If
                            NumCellulare = NumCellulare & "S"
                            NumCellulare = NumCellulare & "N"
                            CliDestinazione = CliDestinazione & NumCellulare.ToString.PadRight(35, " ")
                            sw.WriteLine(CliDestinazione)
                        End If
                    End If
                End If

                If GestioneTrackingFlussiFinanziari Then
                    ' The recipient's financial parameters are required whenever the flag is on,
                    ' even when the record is then skipped; missing ones abort the run.
                    Dim ParamFin As FunzioniElementi.ParametriFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBDataRead, testata.IntestatarioOriginale)
                    If ParamFin.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaParametriFinanziariDaElemento_" & testata.IntestatarioOriginale)
                    ' The 4 record is written only when both CUP and CIG are present. It holds CUP
                    ' in 17 characters, CIG in 17 and one trailing space, 35 in total when neither
                    ' value exceeds 17.
                    If (ParamFin.Cig & "").Trim <> "" AndAlso (ParamFin.Cup & "").Trim <> "" Then
                        CliDestinazione = ""
                        CliDestinazione = CliDestinazione & " "
                        CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                        CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                        CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                        CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                        CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                        CliDestinazione = CliDestinazione & "4"
                        CliDestinazione = CliDestinazione & (ParamFin.Cup & "").Trim.ToString.PadRight(17, " ")
                        CliDestinazione = CliDestinazione & (ParamFin.Cig & "").Trim.ToString.PadRight(17, " ")
                        CliDestinazione = CliDestinazione & " "
                        sw.WriteLine(CliDestinazione)
                    End If
                End If

                If GestionePinCode Then
                    ' Y record: the configured PINCODE padded to 35, repeated for each DDT.
                    If (ValoreArchivio & "").Trim <> "" Then
                        CliDestinazione = ""
                        CliDestinazione = CliDestinazione & " "
                        CliDestinazione = CliDestinazione & " " & CodiceClienteEmittente.ToString.PadLeft(7, "0")
                        CliDestinazione = CliDestinazione & " " & CodiceFornitureParteneza.ToString.PadLeft(3, "0")
                        CliDestinazione = CliDestinazione & " " & testata.DataDDT.ToString.Substring(0, 4)
                        CliDestinazione = CliDestinazione & " " & ProgressivoRigaPrecedente.ToString.PadLeft(2, "0")
                        CliDestinazione = CliDestinazione & " " & testata.NumeroDDT.ToString.Replace("DT", "").PadLeft(7, "0")
                        CliDestinazione = CliDestinazione & "Y"
                        CliDestinazione = CliDestinazione & (ValoreArchivio & "").Trim.ToString.PadRight(35, " ")
                        sw.WriteLine(CliDestinazione)
                    End If
                End If

            Next

            ' Closing flushes the writer and releases the file before the archive functions read
            ' it from disk.
            sw.Close()

            ' A nonzero key means an existing document was appended to, so its archived content is
            ' replaced with the local file. Otherwise the file is saved as a new archive document
            ' of the configured type, tied to ObjForn, and its new key is kept for the carrier
            ' link below.
            If BuffProgInvio <> Nothing Then
                If FunzioniDocumentale.SovraScriviFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, BuffProgInvio, PathFile, Nothing, Nothing, Nothing, Nothing, FunzioniDocumentale.TipoPercorso.PWArchivio) <= 0 Then Throw New Exception("er_SovraScriviFile")
            Else
                Dim DescTipoDocumento As String = IDTipoDocumento & Date.Now.ToString("yyyyMMddHHmmss")
                BuffIDFile = FunzioniDocumentale.SalvaFile(DBData, DBDataTran, DBArchivio, DBArchivioTran, NomeFile, PathFile, 0, "", IDTipoDocumento, NomeFile, "", "", Login.Utente, 0, "txt", Date.Now.ToString("yyyyMMdd"), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, ObjForn.Codice, 0)
                If BuffIDFile <= 0 Then Throw New Exception("er_SalvaFile")
            End If
            ' Reached only after archiving succeeded, since each failed archive step throws before
            ' this line.
            IO.File.Delete(PathFile)

            ' Only a newly created file is linked to the carrier. An appended document's key was
            ' already listed in the pending record's LISTADOC.
            If BuffProgInvio = Nothing Then
                If Not FunzioniDDTVendita.AggiungiDocVettore(DBData, DBDataTran, BuffIDFile, "", "", VettoreRif) Then Throw New Exception("ER_InsDoc_" & BuffIDFile)
            End If

            Return True
        Catch ex As Exception
            ' Closes the writer on failure so the file handle does not stay open after the logged
            ' error.
            If sw IsNot Nothing Then sw.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Collects notes flagged RIPORTADOCTRA = 1 from the given DDTs into one text, one line per
    ''' note in the form DDT number text, and attaches it to the carrier document with an empty file
    ''' key. No file is written here. Returns False on any logged failure.
    ''' </summary>
    Public Function GeneraFileVAC(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal ObjForn As FunzioniElementi.AnagraficaElementi, ByVal ListaKddt As String, ByVal VettoreRif As String, ByVal HashPAElemento As Hashtable) As Boolean
        Try
            Dim FunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim CodiceInterno As Integer = 0
            Dim BuffProgInvio As Integer = 0
            Dim ProgInvio As Integer = 0
            Dim DDTInUso As String = ""
            Dim DataTrasporto As String = ""
            Dim Note As String = ""
            Dim NumeroBordero As String = ""
            Dim ListaNoteDDT As ArrayList = Nothing

            Dim SelectText As String = "SELECT * FROM dt_bartoliniddt " & _
                              "where " & _
                              "(DITTA IS NULL OR DITTA = '' OR DITTA  = ?) AND " & _
                              "(STATO IS NULL OR STATO = '') AND " & _
                              "INVIATO=0 AND VETTORERIF=?"

            Dim SelectCommand As New Odbc.OdbcCommand(SelectText, DBData, DBDataTran)
            SelectCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            SelectCommand.Parameters.AddWithValue("@VETTORERIF", (VettoreRif & "").Trim)
            Dim DAAnagTemp As New Odbc.OdbcDataAdapter(SelectCommand)
            Dim DTAnagTemp As New DataTable
            DAAnagTemp.Fill(DTAnagTemp)
            ' The last matching row wins. NOTABORDERO gives the text used below to skip DDTs
            ' already reported.
            For Each Riga In DTAnagTemp.Rows
                CodiceInterno = Riga.Item("CHIAVE")
                DDTInUso = Riga.Item("LISTADDT")
                NumeroBordero = Riga.Item("NOTABORDERO")
            Next
            Dim Testata As New FunzioniDDTVendita.TestataDDTVendita

            ' Note accumulates across all DDTs, so the attached text keeps the order of ListaKddt.
            For Each Ddt As String In ListaKddt.Trim.Split(",")
                Testata = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBDataRead, Ddt)
                If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Ddt)
                ListaNoteDDT = FunzioniDDTVendita.RecuperaNoteTestataDDTVendita(DBDataRead, Testata.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Normali)
                ' A DDT whose number already appears in the bordereau note is skipped. The test is
                ' a substring match, so number DT1 counts as present when the note holds DT12.
                If Not NumeroBordero.Contains(Testata.NumeroDDT) Then
                    For Each RigaNota As FunzioniCommenti.Nota In ListaNoteDDT
                        ' The first check rules out an empty code value before the numeric
                        ' comparison with 1.
                        If RigaNota.CampiCodice("RIPORTADOCTRA").ToString <> "" AndAlso RigaNota.CampiCodice("RIPORTADOCTRA") = 1 Then
                            Note = Note & "DDT " & Testata.NumeroDDT & " " & RigaNota.pa & Environment.NewLine
                        End If
                    Next
                End If
            Next

            'aggiunge nota completa di documento vettore (nota+file)
            If Not FunzioniDDTVendita.AggiungiDocVettore(DBData, DBDataTran, "", Note, "", VettoreRif) Then Throw New Exception("ER_InsNota")

            ' The note is attached even when no DDT contributed any line, in which case Note is
            ' empty.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Renders the bill list and notes into a PDF at a fixed generic path and returns that path
    ''' encrypted by Utility.CryptData, or an empty string on failure. Language is a class member
    ''' and is loaded before the PDF is built. Because the file name is fixed, each call overwrites
    ''' the previous PDF.
    ''' </summary>
    Public Function GeneraFileBordero(ByVal ListaBolle As ArrayList, ByVal Note As String, ByVal IndirizzoDictionary As String) As String
        Try
            'carica il dictionary con le sole etichette relative ai report
            Language = Utility.GetDictionary("it", IndirizzoDictionary, "application")
            Dim PathFile As String = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.GENERIC, "GENERIC", "", "", 0, "") & ("ElencoBolle.pdf")
            Dim Page As New Siberix.Report.Report
            GeneraDocumentoPDFBordero(Page, ListaBolle, Note)
            ' Publish writes the rendered report to PathFile, so the path returned below points to
            ' an existing file.
            Page.Publish(PathFile, 0)
            Return Utility.CryptData(PathFile)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
End Class
