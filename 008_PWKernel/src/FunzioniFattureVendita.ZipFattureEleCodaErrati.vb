' Supports electronic sales invoices in four ways: it writes a description-only goods line into a
' simplified invoice XML, checks a stored invoice's rows and total against recalculated values,
' resolves a stored document to a local file path, and packs the XML files of a filtered set of
' invoices into one zip. The zip builder selects invoice keys with SQL. For each key it finds the
' document through either the last electronic-invoice state record or the document references,
' then passes it to the path resolver, which may extract the file into the temp folder. The
' error-queue routines insert or remove a sequence number; their shorter overloads open a
' connection or pass no transaction, then delegate to the transactional form. Every routine here
' logs its exception and returns False or an empty string instead of throwing.
Imports System.Xml
Imports System.IO
Imports System.Data.Odbc
Partial Public Class FunzioniFattureVendita
    ''' <summary>
    ''' Writes one DatiBeniServizi element that carries only text, with Importo and the nested
    ''' DatiIVA/Imposta both fixed at 0.00. The Writer must already have the enclosing body element
    ''' open, because this closes only what it opens. WriteRaw does not escape its input, so Testo
    ''' must already be valid XML text. A Nothing Testo becomes an empty Descrizione through the
    ''' &amp; "" concatenation.
    ''' </summary>
    Private Function GeneraDocumentoFatturazioneElettronica_Semplificata_RigaSoloDescrizione(Writer As Xml.XmlTextWriter, Testo As String) As Boolean
        Try
            Writer.WriteStartElement("DatiBeniServizi")
            Writer.WriteStartElement("Descrizione")
            Writer.WriteRaw((Testo & "").Trim)
            Writer.WriteEndElement()
            Writer.WriteStartElement("Importo")
            Writer.WriteRaw("0.00")
            Writer.WriteEndElement()
            Writer.WriteStartElement("DatiIVA")
            Writer.WriteStartElement("Imposta")
            Writer.WriteRaw("0.00")
            Writer.WriteEndElement()
            Writer.WriteEndElement()
            Writer.WriteEndElement()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reloads the invoice header, its sales reason and its rows, then checks each row for internal
    ''' consistency. It returns False and logs an error code naming the row or header key at the
    ''' first mismatch, and returns True only when every row and the header total agree.
    ''' </summary>
    Public Function ControllaDatiFatturaUMVendita(ByRef DBData As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveFattura As Integer) As Boolean
        Try
            Dim Fun1 As New FunzioniAnagrafiche(Login)
            Dim Param As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim NumeroDecimaliValori As Integer = 2
            ' An empty or missing parameter keeps the default of 2 decimals. A non-numeric value
            ' makes Integer.Parse throw, and the method then returns False.
            If Param.ContainsKey("NUMERODECIMALIVALORI") AndAlso (Param("NUMERODECIMALIVALORI") & "").Trim <> "" Then NumeroDecimaliValori = Integer.Parse(Param("NUMERODECIMALIVALORI"))
            Dim NumeroDecimaliQuantita As Integer = 2
            If Param.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (Param("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then NumeroDecimaliQuantita = Integer.Parse(Param("NUMERODECIMALIQUANTITA"))
            Dim NumeroDecimaliSconti As Integer = 2
            If Param.ContainsKey("NUMERODECIMALISCONTI") AndAlso (Param("NUMERODECIMALISCONTI") & "").Trim <> "" Then NumeroDecimaliSconti = Integer.Parse(Param("NUMERODECIMALISCONTI"))
            ' This precision is fixed and is not read from the parameters; it is used only for the
            ' final header-total comparison.
            Dim NumeroDecimaliEccedenza As Integer = 2
            Dim Testata As TestataFatturaVendita
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita
            Dim CambioFatt As Decimal
            Dim Righe As ArrayList
            Dim Imponibile As Decimal
            Testata = RecuperaTestataFatturaVendita(DBData, DBdataTran, ChiaveFattura)
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
            CausaleVendita = Fun1.RecuperaCausaleVendita(DBData, DBdataTran, Testata.Causale)
            If (CausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & Testata.Causale)
            CambioFatt = Testata.Cambio
            Righe = RecuperaRigheFatturaVendita(DBData, DBdataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
            If Righe Is Nothing Then Throw New Exception("er_RecuperaRigheFatturaVendita_" & ChiaveFattura)
            ' With grouping active, the rows are checked in their grouped form, so the header
            ' total is compared against the grouped amounts.
            If Testata.RaggruppaRighe = RaggrupaRighe.Raggruppa Then
                Righe = RicalcolaRigheConRaggruppamento(Righe, Testata)
                If Righe Is Nothing Then Throw New Exception("er_RicalcolaRigheConRaggruppamento_" & ChiaveFattura)
            End If
            Imponibile = 0
            For Each Riga As RigaFattura In Righe
                ' Unit and unit of sale are compared without regard to case or surrounding spaces,
                ' and a Nothing value counts as empty.
                If (Riga.UnitaMisura & "").Trim.ToUpper <> (Riga.UMVendita & "").Trim.ToUpper Then Throw New Exception("er_UMVEN_noncorretta_" & Riga.Chiave)
                If Math.Round(Riga.Quantita, NumeroDecimaliQuantita) <> Math.Round(Riga.QuantitaVendita, NumeroDecimaliQuantita) Then Throw New Exception("er_QTAVEN_noncorretta_" & Riga.Chiave)
                If Math.Round(Riga.Prezzo, NumeroDecimaliValori) <> Math.Round(Riga.PrezzoVendita, NumeroDecimaliValori) Then Throw New Exception("er_PRZVEN_noncorretta_" & Riga.Chiave)
                If Math.Round(Riga.PrezzoValAzienda, NumeroDecimaliValori) <> Math.Round(Riga.PrezzoVenVa, NumeroDecimaliValori) Then Throw New Exception("er_PRZVENVA_noncorretta_" & Riga.Chiave)
                Dim PrezzoCalc As Decimal = Riga.Prezzo
                ' A price in a foreign currency is converted by dividing by the header exchange
                ' rate. For example, Prezzo 110 with CambioFatt 1.1 gives 100, which must then
                ' match both company-currency prices to NumeroDecimaliValori decimals. A zero rate
                ' leaves the price unconverted.
                If Login.ValutaAzienda <> Riga.Valuta AndAlso CambioFatt <> 0 Then PrezzoCalc = Riga.Prezzo / CambioFatt
                If Math.Round(Riga.PrezzoValAzienda, NumeroDecimaliValori) <> Math.Round(PrezzoCalc, NumeroDecimaliValori) Then Throw New Exception("er_PRZVENVA_noncorretta_PrezzoValAzienda_" & Riga.Chiave)
                If Math.Round(Riga.PrezzoVenVa, NumeroDecimaliValori) <> Math.Round(PrezzoCalc, NumeroDecimaliValori) Then Throw New Exception("er_PRZVENVA_noncorretta_PrezzoVenVa_" & Riga.Chiave)

                Dim PrezzoNettoRiga As Decimal = CalcolaPrezzoNettoRigaFatVen(Riga.Prezzo, Riga.Sconto1, Riga.Sconto2, Riga.Sconto3, Riga.Sconto4, Riga.Sconto5, Riga.Sconto6, Riga.Sconto7, Riga.Sconto8, Riga.Sconto9)
                Dim PrezzoValAzNetto As Decimal = PrezzoNettoRiga
                ' A zero rate is replaced with 1 and the net price is used unchanged as the
                ' company-currency price. Otherwise the net price is divided by the rate and
                ' rounded to 6 decimals; for example, 12.345 / 1.1 gives 11.222727. Because
                ' CambioFatt itself is overwritten, the replacement 1 carries over to all later
                ' rows.
                If CambioFatt = 0 Then CambioFatt = 1 Else PrezzoValAzNetto = Math.Round(PrezzoNettoRiga / CambioFatt, 6, MidpointRounding.AwayFromZero)
                ' CambioFatt is non-zero at this point, so this repeats the division from
                ' PrezzoNettoRiga and produces the same value as the previous step.
                If CambioFatt = 0 Then CambioFatt = 1 Else PrezzoValAzNetto = Math.Round(PrezzoNettoRiga / CambioFatt, 6, MidpointRounding.AwayFromZero)
                ' Row totals are rounded half away from zero to 2 decimals and must equal the
                ' stored values exactly. For example, net 12.345 with quantity 2 gives 24.69, and
                ' 11.222727 × 2 = 22.445454 gives 22.45.
                Dim VATOTCalc As Decimal = Math.Round(PrezzoNettoRiga * Riga.Quantita, 2, MidpointRounding.AwayFromZero)
                Dim VATOTVACalc As Decimal = Math.Round(PrezzoValAzNetto * Riga.Quantita, 2, MidpointRounding.AwayFromZero)
                If Riga.VaTot <> VATOTCalc Then Throw New Exception("er_VATOT_noncorretta_" & Riga.Chiave)
                If Riga.VaTotVa <> VATOTVACalc Then Throw New Exception("er_VATOTVA_noncorretta_" & Riga.Chiave)
                ' Only reasons that do not invert amount and tax, and only rows that are not
                ' gifts, add to the taxable amount. Other rows are still checked but add nothing
                ' to the total compared with Testata.Totale.
                If CausaleVendita.InvertiImportoImposta = False Then
                    If Riga.Omaggio = False Then Imponibile += Math.Round(VATOTCalc, 2, MidpointRounding.AwayFromZero)
                End If
            Next
            If Math.Round(Testata.Totale, NumeroDecimaliEccedenza) <> Math.Round(Imponibile, NumeroDecimaliEccedenza) Then Throw New Exception("er_TOTALETESTATA_noncorretto_" & Testata.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Turns a document record into a readable local path according to how the document is stored.
    ''' It returns an empty string when an absolute or relative file does not exist, when the
    ''' storage type is not one of the four handled, or on any error.
    ''' </summary>
    Private Function GeneraUrlFilePdf(ByRef DBData As OdbcConnection, ByRef Doc As FunzioniDocumentale.DocumentProperty) As String
        Try

            Dim UrlFile As String = ""
            Dim Fun1 As New FunzioniDocumentale(Login)


            Select Case Doc.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Assoluto
                    If (Doc.File <> "") AndAlso System.IO.File.Exists(Doc.File) Then UrlFile += Doc.File.ToString.Trim
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    ' A relative path is resolved against the application root with a forward
                    ' slash, and it is accepted only if that combined file exists.
                    If (Doc.File <> "") AndAlso System.IO.File.Exists(Login.RootPath & "/" & Doc.File) Then UrlFile = (Login.RootPath & "/" & Doc.File.ToString.Trim)
                Case FunzioniDocumentale.TipoPercorso.Database
                    Dim Percorso As String
                    Dim NomeFile As String = Doc.File
                    ' A document stored in the database is written into the generic temp folder
                    ' under its own file name. Any stale copy is deleted first, so the returned
                    ' file is always the freshly extracted one.
                    Percorso = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TempPath, "GENERIC", "", "", 0, "") & NomeFile
                    If File.Exists(Percorso) Then File.Delete(Percorso)
                    If Not Fun1.RecuperaFileFromDatabase(Doc.Codice, Percorso) Then Throw New Exception("er_RecuperaFileFromDatabase")
                    UrlFile = Percorso
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    ' For the archive storage type, the archive routine supplies the path itself,
                    ' and an empty answer counts as a failure.
                    Dim PercorsoFile As String = Fun1.RecuperaFileFromPWArchivio(DBData, Doc.Codice)
                    If (PercorsoFile & "").Trim = "" Then Throw New Exception("er_RecuperaFileFromPWArchivio_" & Doc.Codice)
                    UrlFile = PercorsoFile
            End Select

            Return UrlFile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Inserts a space after every CaratteriDistanza characters by taking one chunk and recursing
    ''' on the rest with StartIndex 0. For example, "ABCDEFG" with distance 3 gives "ABC" + " " +
    ''' "DEF G" = "ABC DEF G". A string no longer than the distance is returned unchanged.
    ''' </summary>
    Private Function AddSpaces(ByRef Stringa As String, StartIndex As Integer, CaratteriDistanza As Integer) As String
        Try
            If Stringa.Length <= CaratteriDistanza Then Return Stringa
            Dim StartIndexStringaSucc As Integer = StartIndex + CaratteriDistanza
            Dim LunghezzaStringaSucc As Integer = Stringa.Length - StartIndexStringaSucc
            Return Stringa.Substring(StartIndex, CaratteriDistanza) & " " & AddSpaces(Stringa.Substring(StartIndexStringaSucc, LunghezzaStringaSucc), 0, CaratteriDistanza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Builds ArchivioFattureXML.zip in the generic temp folder from the XML documents of the
    ''' invoices that match the filters, and returns its path. It returns an empty string if any
    ''' step fails, because every lookup failure inside the loop throws and aborts the whole
    ''' archive.
    ''' </summary>
    Public Function GeneraZipFattureEle(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBArch As OdbcConnection, ByRef DBArchTran As OdbcTransaction, _
                                        DataDa As String, DataA As String, NumeroDa As String, NumeroA As String, Intestatario As String, Causale As String, Stato As StatoFatturazioneElettronica) As String
        ' This second connection is used only to resolve file paths, separately from the caller's
        ' connection and transaction, and is closed on every exit through the Finally block.
        Dim DBVar5 As New OdbcConnection
        Dim Param As Dictionary(Of String, String) = Nothing
        Try
            DBVar5.ConnectionString = Login.DBAziendaString
            DBVar5.Open()

            Dim StatoFattEle As New FunzioniFattureVendita.StatoFattElettronica
            Dim DocumentoRiferimentoIf As New FunzioniDocumentale.DocumentProperty
            Dim Fun5 As New FunzioniDocumentale(Login)
            Param = Utility.GetParameters("GestioneFattureVendita", "", True)
            Dim UrlZipFatture As String = ""
            Dim Sql As String = ""
            Sql = "SELECT CHIAVE FROM dt_fatven_head "
            ' The three ? placeholders, here and in the two subqueries, are bound by position to
            ' the three identical company parameters added below. The parameter names are ignored
            ' by ODBC, so the number of placeholders and the number of parameters must match.
            Sql += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            If Utility.IsDate((DataDa & "").Trim) Then Sql += " AND DATAFATTURA >= " & DataDa
            If Utility.IsDate((DataA & "").Trim) Then Sql += " AND DATAFATTURA <= " & DataA
            If (NumeroDa & "").Trim <> "" Then Sql &= " AND NUMEROFATTURA >= '" & Utility.ValidateString((NumeroDa & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            If (NumeroA & "").Trim <> "" Then Sql &= " AND NUMEROFATTURA <= '" & Utility.ValidateString((NumeroA & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            If (Intestatario & "").Trim <> "" Then Sql &= " AND INTESTATARIO = '" & Utility.ValidateString((Intestatario & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            ' Invoices whose holder appears in an_enti_pfin with PAPR 2 are excluded whatever the
            ' other filters are, and only reasons with NOFATTELE = 0 are allowed.
            Sql += " AND INTESTATARIO NOT IN ( SELECT ELEMENTO FROM an_enti_pfin WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND PAPR = " & 2 & ")"
            If (Causale & "").Trim <> "" Then Sql &= " AND CAUSALE = '" & Utility.ValidateString((Causale & "").Trim, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            Sql += " AND CAUSALE IN ( SELECT CODICE FROM an_causaliven WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND NOFATTELE = 0)"
            ' VB evaluates this left to right as (Stato = Esclusa) = False, so the state filter is
            ' applied for every Stato except Esclusa.
            If Stato = StatoFatturazioneElettronica.Esclusa = False Then
                ' Any single state filters on its integer enum value. InviatoConfermata instead
                ' accepts a fixed set of four stored values.
                If Stato <> StatoFatturazioneElettronica.InviatoConfermata Then Sql &= " AND STATOFATTELETTRONICA = " & Utility.ValidateString(CStr(CInt(Stato)), TelnoVan.TelnoVan.MatchType.Sql)
                If Stato = StatoFatturazioneElettronica.InviatoConfermata Then Sql &= " AND STATOFATTELETTRONICA IN (" & 1 & "," & 5 & "," & 2 & "," & 7 & ")"
            End If
            Dim Comando = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("@DITTA1", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@DITTA2", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@DITTA3", Login.Azienda & "")
            Dim Dap = New Odbc.OdbcDataAdapter(Comando)
            Dim Dt As New DataTable
            Dap.Fill(Dt)
            Dim EnumRighe As IEnumerator = Dt.Rows.GetEnumerator()
            Using zip As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
                UrlZipFatture = Utility.CreatePath(TelnoVan.TelnoVan.TypePath.TempPath, "GENERIC", "", "", 0, "") & "\ArchivioFattureXML.zip"
                ' Any previous archive with the same name is removed, so each call produces a zip
                ' that holds only this run's files.
                If System.IO.File.Exists((UrlZipFatture & "").Trim) Then System.IO.File.Delete((UrlZipFatture & "").Trim)
                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                While EnumRighe.MoveNext()
                    Dim KF As Integer = 0
                    ' Rows whose key is not a positive integer are skipped rather than treated as
                    ' errors.
                    If Integer.TryParse((EnumRighe.Current("CHIAVE") & "").Trim, KF) = False Then Continue While
                    If KF <= 0 Then Continue While
                    Dim UrlFattXml As String = ""
                    Dim CreaXmlFattureElet As Boolean
                    ' The parameter chooses how each invoice's file is found. A value that is not
                    ' "True" or "False" makes Boolean.Parse throw, and the whole call then returns
                    ' an empty string.
                    If Param.ContainsKey("CREAXMLFATTELE") AndAlso (Param("CREAXMLFATTELE") & "").Trim <> "" Then CreaXmlFattureElet = Boolean.Parse((Param("CREAXMLFATTELE") & "").Trim) Else CreaXmlFattureElet = False
                    If CreaXmlFattureElet Then
                        Dim StatoFattEleCol As ArrayList = RecuperaStatoFattElettronicaDaChiaveFattura(DBData, DBDataTran, KF)
                        ' Invoices with no electronic-invoice state record are skipped silently,
                        ' and only the last record in the returned list is examined.
                        If StatoFattEleCol Is Nothing OrElse StatoFattEleCol.Count <= 0 Then Continue While
                        StatoFattEle = CType(StatoFattEleCol(StatoFattEleCol.Count - 1), FunzioniFattureVendita.StatoFattElettronica)
                        If StatoFattEle.Chiave <= 0 Then Throw New Exception("er_RecuperaStatoFattElettronicaDaChiaveFattura_" & KF)
                        Dim Ammesso As Boolean = False
                        ' Decides from that record's notification code, token and HTTP status
                        ' whether the invoice belongs to the requested state. Esclusa and InCoda
                        ' never admit a file, while Nessuno always does.
                        Select Case Stato
                            Case StatoFatturazioneElettronica.Esclusa, StatoFatturazioneElettronica.InCoda
                                Ammesso = False
                            Case StatoFatturazioneElettronica.Nessuno
                                Ammesso = True
                            Case StatoFatturazioneElettronica.Inviato
                                Ammesso = ((StatoFattEle.StatoNotifica & "").Trim = "" AndAlso (StatoFattEle.Token & "").Trim <> "")
                            Case StatoFatturazioneElettronica.InviatoSdi
                                Ammesso = ((StatoFattEle.StatoNotifica & "").Trim = "TX")
                            Case StatoFatturazioneElettronica.Anomalia
                                Ammesso = ((StatoFattEle.StatoNotifica & "").Trim = "IF")
                            Case StatoFatturazioneElettronica.Scartata
                                Ammesso = ((StatoFattEle.StatoNotifica & "").Trim = "DT" OrElse (StatoFattEle.StatoNotifica & "").Trim = "NE(KO)" OrElse (StatoFattEle.StatoNotifica & "").Trim = "NS")
                            Case StatoFatturazioneElettronica.Confermata
                                Ammesso = ((StatoFattEle.StatoNotifica & "").Trim = "AT" OrElse (StatoFattEle.StatoNotifica & "").Trim = "NE(OK)" OrElse (StatoFattEle.StatoNotifica & "").Trim = "RC" OrElse (StatoFattEle.StatoNotifica & "").Trim = "MC")
                            Case StatoFatturazioneElettronica.InviatoConfermata
                                ' After expanding the Not, this admits records that have a token
                                ' but no notification yet, or a notification of AT, NE(OK), RC or
                                ' MC, or no token together with HTTP 503.
                                Ammesso = Not (((StatoFattEle.StatoNotifica & "").Trim <> "" OrElse (StatoFattEle.Token & "").Trim = "") AndAlso (StatoFattEle.StatoNotifica & "").Trim <> "AT" AndAlso (StatoFattEle.StatoNotifica & "").Trim <> "NE(OK)" AndAlso (StatoFattEle.StatoNotifica & "").Trim <> "RC" AndAlso (StatoFattEle.StatoNotifica & "").Trim <> "MC") OrElse ((StatoFattEle.Token & "").Trim = "" AndAlso StatoFattEle.HttpStatus = Net.HttpStatusCode.ServiceUnavailable)
                            Case StatoFatturazioneElettronica.InTransitoVersoSdi
                                Ammesso = ((StatoFattEle.Token & "").Trim = "" AndAlso StatoFattEle.HttpStatus = Net.HttpStatusCode.ServiceUnavailable)
                            Case Else
                                Ammesso = ((StatoFattEle.StatoNotifica & "").Trim = "AT" OrElse (StatoFattEle.StatoNotifica & "").Trim = "NE(OK)" OrElse (StatoFattEle.StatoNotifica & "").Trim = "RC" OrElse (StatoFattEle.StatoNotifica & "").Trim = "MC")
                        End Select
                        ' UrlFattXml is still empty at this point, so only Ammesso decides whether
                        ' the document is resolved. Records that are not admitted just contribute
                        ' no file.
                        If (UrlFattXml & "").Trim = "" AndAlso Ammesso Then
                            If StatoFattEle.KDoc <= 0 Then Throw New Exception("er_KDocFatt_" & StatoFattEle.Chiave)
                            DocumentoRiferimentoIf = Fun5.ProprietaDocumento(DBData, DBDataTran, StatoFattEle.KDoc)
                            If DocumentoRiferimentoIf.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & StatoFattEle.KDoc)
                            UrlFattXml = GeneraUrlFilePdf(DBVar5, DocumentoRiferimentoIf)
                            If (UrlFattXml & "").Trim = "" Then Throw New Exception("er_GeneraUrlFile_" & DocumentoRiferimentoIf.Codice)
                        End If
                    Else
                        ' Without the state records, the document is looked up through the
                        ' references that link the invoice key to an FATTURAELETTRONICA document,
                        ' and a missing link aborts the archive.
                        DocumentoRiferimentoIf = Fun5.RecuperaDocumentoDaRiferimenti(DBData, DBDataTran, KF, "FATTURAVENDITA", "", "FATTURAELETTRONICA", "")
                        If DocumentoRiferimentoIf.Codice <= 0 Then Throw New Exception("er_RecuperaDocumentoDaRiferimenti_" & KF)
                        UrlFattXml = GeneraUrlFilePdf(DBVar5, DocumentoRiferimentoIf)
                        If (UrlFattXml & "").Trim = "" Then Throw New Exception("er_GeneraUrlFile_" & DocumentoRiferimentoIf.Codice)
                    End If
                    ' Files go into the root of the zip under their own names, and a path that no
                    ' longer exists is skipped.
                    If (UrlFattXml & "").Trim <> "" AndAlso System.IO.File.Exists((UrlFattXml & "").Trim) Then zip.AddFile((UrlFattXml & "").Trim, "\")
                End While
                zip.Save((UrlZipFatture & "").Trim)
                zip.Dispose()
            End Using
            DBVar5.Close()
            Return (UrlZipFatture & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DBVar5.State <> ConnectionState.Closed Then DBVar5.Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection to the company database for one insert with no transaction, and
    ''' closes it on every exit.
    ''' </summary>
    Public Function InserisciInCodaErrati(SeqNumAttivo As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As Boolean = InserisciInCodaErrati(DBData, SeqNumAttivo)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function InserisciInCodaErrati(ByRef DBData As OdbcConnection, SeqNumAttivo As Integer) As Boolean
        Try
            Return InserisciInCodaErrati(DBData:=DBData, DBdataTran:=Nothing, SeqNumAttivo:=SeqNumAttivo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds an active ('A') entry for SeqNumAttivo to the error queue, stamped with the current
    ''' user, program, company and database time. The command joins DBDataTran only when one is
    ''' given, and exactly one inserted row is required for True.
    ''' </summary>
    Public Function InserisciInCodaErrati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, SeqNumAttivo As Integer) As Boolean
        Try
            Dim Sql As String = "INSERT INTO dt_fattele_sq_er (INUSE, USERINUSE, PRGINUSE, PWUTENTE, PWDATA, PWPROGRAMMA, STATO, DITTA, SEQNUM, TIPO) VALUES"
            ' SeqNumAttivo is an Integer, so it is concatenated directly. The three ? placeholders
            ' take user, program and company in that order, which must match the order the
            ' parameters are added below.
            Sql += "(0, '', '', ?, CURRENT_TIMESTAMP, ?, '', ?," & SeqNumAttivo & ", 'A')"
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(Sql, DBData)
            Else
                Comando = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Comando.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            If Comando.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciInCodaErrati_ATTIVO_" & SeqNumAttivo)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection, removes the entry through the connection-only overload, and closes
    ''' the connection on every exit.
    ''' </summary>
    Public Function EliminaInCodaErrati(SeqNumAttivo As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Ris As Boolean = EliminaInCodaErrati(DBData, SeqNumAttivo)
            DBData.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function EliminaInCodaErrati(ByRef DBData As OdbcConnection, SeqNumAttivo As Integer) As Boolean
        Try
            ' Passes Nothing as the transaction, so the removal runs outside any transaction on
            ' the given connection.
            Return EliminaInCodaErrati(DBData, Nothing, SeqNumAttivo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
