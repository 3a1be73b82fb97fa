' Works out how far a purchase order has been invoiced, files the order's documents in the
' document archive with version numbers, and reads the notes on the order header. The invoicing
' routine totals the order rows, picks a C/P/N state for the header and writes it with the
' invoiced and down-payment totals. It then pushes the invoiced value per job code to the job cost
' totals. Each archiving pair has a wrapper that opens the company and archive connections with
' their own transactions, delegates to an overload using the caller's transactions, and commits
' both only on a positive document code. Failures are logged and returned as False, 0 or Nothing
' instead of being thrown, so every caller must test the result.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Runs inside the caller's connection and transaction and never commits or rolls back itself.
    ''' On any failure it logs and returns False, leaving the caller to roll back the header update
    ''' and any job totals already written.
    ''' </summary>
    Public Function AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' Sum of ValoreFatturato over all four kept row types. It is written to
            ' TOTALEFATTURATO.
            Dim TotaleFatturato As Double = 0

            ' These three counters decide the header state after the loop. A row whose progress is
            ' none of Completata, Parziale or NonIniziata is counted in none of them.
            Dim NumeroRigheParzialmenteFatturate As Integer = 0
            Dim NumeroRigheNonIniziate As Integer = 0
            Dim NumeroRigheTotalmenteFatturate As Integer = 0

            ' Maps each job code to the invoiced value charged to it. Each entry later becomes one
            ' call to AggiornaTotaleCostiPerCommessa.
            Dim HashRigheOrdine As New Collections.Hashtable

            ' Comma-separated list of the four row types to load. The loop below handles exactly
            ' these four, in two groups.
            Dim TipiRigaDaPrendere As String = TipoRigaCicloAttivo.Riga & "," & TipoRigaCicloAttivo.RigaCopertura & "," & TipoRigaCicloAttivo.RigaCommentoRiga & "," & TipoRigaCicloAttivo.RigaSpecial

            Dim RowsRigheOrdine As ArrayList = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, "", False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipiRigaDaPrendere)

            Dim RigaOrdine As RigaOrdineAcquisto
            ' RigaOrd is assigned to a RigaOrdineAcquisto variable, so a list element of another
            ' type would raise a cast error and make the function return False.
            For Each RigaOrd As Object In RowsRigheOrdine
                RigaOrdine = RigaOrd

                ' Normal and coverage rows carry a single job code, which receives the row's full
                ' invoiced value.
                If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Riga Or RigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaCopertura Then
                    TotaleFatturato += RigaOrdine.ValoreFatturato

                    If RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Completata Then
                        NumeroRigheTotalmenteFatturate = NumeroRigheTotalmenteFatturate + 1
                    ElseIf RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Parziale Then
                        NumeroRigheParzialmenteFatturate = NumeroRigheParzialmenteFatturate + 1
                    ElseIf RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.NonIniziata Then
                        NumeroRigheNonIniziate = NumeroRigheNonIniziate + 1
                    End If

                    'Aggiorno avanzamento fatturazione Centro Di Costo
                    If If(RigaOrdine.CodiceCommessa, "").Trim <> "" Then
                        If HashRigheOrdine.ContainsKey(RigaOrdine.CodiceCommessa) Then
                            ' Accumulates when several rows share a job code. Two rows on job A
                            ' invoiced 30 and 70 leave A = 100.
                            HashRigheOrdine(RigaOrdine.CodiceCommessa) += RigaOrdine.ValoreFatturato
                        Else
                            HashRigheOrdine.Add(RigaOrdine.CodiceCommessa, RigaOrdine.ValoreFatturato)
                        End If
                    End If

                ElseIf RigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaCommentoRiga Or RigaOrdine.TipoRiga = TipoRigaCicloAttivo.RigaSpecial Then
                    ' Comment and special rows count toward the totals like normal rows. Their job
                    ' code field may hold several codes separated by commas.
                    TotaleFatturato += RigaOrdine.ValoreFatturato

                    If RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Completata Then
                        NumeroRigheTotalmenteFatturate = NumeroRigheTotalmenteFatturate + 1
                    ElseIf RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.Parziale Then
                        NumeroRigheParzialmenteFatturate = NumeroRigheParzialmenteFatturate + 1
                    ElseIf RigaOrdine.AvanzamentoFatturazione = AvanzamentoOrdineAcquisto.NonIniziata Then
                        NumeroRigheNonIniziate = NumeroRigheNonIniziate + 1
                    End If

                    'Aggiorno avanzamento fatturazione Centro Di Costo
                    If If(RigaOrdine.CodiceCommessa, "").Trim <> "" Then
                        ' The row value is split equally across the parts. "A,B" with 100 invoiced
                        ' adds 50 to A and 50 to B. The divisor is the number of parts after
                        ' splitting, including any empty ones, which are skipped and get no share.
                        Dim DividioneCommesse() As String = RigaOrdine.CodiceCommessa.Split(",")
                        Dim CodCommessa As String

                        For IndCom As Integer = 0 To DividioneCommesse.Length - 1
                            CodCommessa = DividioneCommesse(IndCom)
                            If CodCommessa <> "" Then
                                If HashRigheOrdine.ContainsKey(CodCommessa) Then
                                    HashRigheOrdine(CodCommessa) += (RigaOrdine.ValoreFatturato / RigaOrdine.CodiceCommessa.Split(",").Count)
                                Else
                                    HashRigheOrdine.Add(CodCommessa, (RigaOrdine.ValoreFatturato / RigaOrdine.CodiceCommessa.Split(",").Count))
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' The initial Completata is always replaced by one of the branches below.
            Dim AvanzamentoFatturazioneTestata As AvanzamentoOrdineAcquisto = AvanzamentoOrdineAcquisto.Completata

            ' Completed only when at least one row is complete and none is partial or not started.
            ' For example, 2 complete plus 1 not started falls to the final Else and gives
            ' Parziale.
            If NumeroRigheTotalmenteFatturate > 0 AndAlso NumeroRigheParzialmenteFatturate = 0 AndAlso NumeroRigheNonIniziate = 0 Then
                AvanzamentoFatturazioneTestata = AvanzamentoOrdineAcquisto.Completata
            ElseIf NumeroRigheTotalmenteFatturate = 0 AndAlso NumeroRigheParzialmenteFatturate = 0 AndAlso NumeroRigheNonIniziate > 0 Then
                AvanzamentoFatturazioneTestata = AvanzamentoOrdineAcquisto.NonIniziata
            ElseIf NumeroRigheTotalmenteFatturate = 0 AndAlso NumeroRigheParzialmenteFatturate = 0 AndAlso NumeroRigheNonIniziate = 0 Then
                AvanzamentoFatturazioneTestata = AvanzamentoOrdineAcquisto.NonIniziata
            Else
                AvanzamentoFatturazioneTestata = AvanzamentoOrdineAcquisto.Parziale
            End If

            'Recupero la Somma degli Acconti assegnati agli ORDINI
            Dim SommaAcconti As Double = 0
            ' Down payments are summed only for orders not fully invoiced. A completed order
            ' therefore gets TOTALEACCONTO = 0.
            If AvanzamentoFatturazioneTestata <> AvanzamentoOrdineAcquisto.Completata Then
                Dim FunzioniFatt As New FunzioniFattureFornitore(Login)
                Dim Acc As FunzioniFattureFornitore.RigaFatturaAcconto
                Dim RowsRigheAcconto As ArrayList = FunzioniFatt.RecuperaRigheFatturaAccontoDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TipoOrdine.Ordine)
                For Each RigaAcconto As Object In RowsRigheAcconto
                    Acc = RigaAcconto
                    ' Each down-payment row adds its absolute value minus the amount already
                    ' reversed. A row of 500 with 200 reversed contributes 300.
                    SommaAcconti += Acc.ValoreAssoluto - Acc.ValoreStornato
                Next
            End If

            Dim QUERYUPD As String = "UPDATE dt_ordacq_head"
            ' PWDATA, PWUTENTE and PWPROGRAMMA record who changed the header, when, and from which
            ' program.
            QUERYUPD += " SET PWDATA=CURRENT_TIMESTAMP,"
            QUERYUPD += " PWUTENTE=?,"
            QUERYUPD += " PWPROGRAMMA=?,"
            Select Case AvanzamentoFatturazioneTestata
                Case AvanzamentoOrdineAcquisto.Completata
                    QUERYUPD += " AVANZAMENTOFATTURAZIONE='C',"
                Case AvanzamentoOrdineAcquisto.Parziale
                    QUERYUPD += " AVANZAMENTOFATTURAZIONE='P',"
                Case AvanzamentoOrdineAcquisto.NonIniziata
                    QUERYUPD += " AVANZAMENTOFATTURAZIONE='N',"
            End Select
            ' ToString uses the current culture, so the decimal comma is swapped for a dot to give
            ' a numeric SQL literal. In an Italian culture 1234.5 renders as "1234,5" and is
            ' written as 1234.5. This relies on ToString emitting no thousands separator.
            QUERYUPD += " TOTALEFATTURATO=" & System.Math.Round(TotaleFatturato, 6).ToString.Replace(",", ".") & ","
            ' Down payments are rounded to 4 decimals, whereas the invoiced total above keeps 6.
            QUERYUPD += " TOTALEACCONTO=" & System.Math.Round(SommaAcconti, 4).ToString.Replace(",", ".")
            QUERYUPD += " WHERE CHIAVE=" & ChiaveOrdine

            ' ODBC binds the ? placeholders by position, not by name. The two parameters must be
            ' added in the same order as PWUTENTE and PWPROGRAMMA appear in the SQL.
            Dim MYSQLUPD As New OdbcCommand(QUERYUPD, DBdata, DBdataTran)
            MYSQLUPD.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            MYSQLUPD.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            Dim Upd As Integer = MYSQLUPD.ExecuteNonQuery
            ' Exactly one header row must match the key. Zero or several updated rows raise an
            ' error, and the function returns False.
            If Upd <> 1 Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineAcquisto")

            If HashRigheOrdine.Count > 0 Then
                Dim FunzCommessa As New FunzioniCommessa(Login)

                ' Enumerating a Hashtable yields DictionaryEntry items, read here late-bound
                ' through KEY and VALUE. The order in which job codes are processed is
                ' unspecified.
                Dim Dict_EnumInfo As IEnumerator = HashRigheOrdine.GetEnumerator
                While Dict_EnumInfo.MoveNext
                    ' The first failing job update aborts the loop. Job totals already written
                    ' stay in the caller's transaction.
                    If Not FunzCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, ChiaveOrdine, FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.OrdineAcquisto, Dict_EnumInfo.Current.KEY, FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Fatturato, Dict_EnumInfo.Current.VALUE) Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                End While

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company and archive connections, each with a transaction, so the archived file
    ''' and the order changes are committed or rolled back together. It returns the new document
    ''' code, or False (0 as Integer) on failure.
    ''' </summary>
    Public Function ArchiviaDocOrdineAcquisto(ByVal ChiaveOrdine As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String, ByVal DocumentoFirmato As Boolean) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DbArchivio As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The company transaction is begun before the archive connection is opened. If the
            ' archive open fails, the catch block still rolls back the company transaction.
            DBDataTran = DBData.BeginTransaction()

            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()
            DBArchTran = DbArchivio.BeginTransaction()

            Dim Archiviazione As Integer = ArchiviaDocOrdineAcquisto(DBData, DBDataTran, DbArchivio, DBArchTran, ChiaveOrdine, IndirizzoFileTemporaneo, InsInAreaTransitoInvioMail, InsertAllegato, OriginalUploadedFile, DocumentoFirmato)
            ' The overload reports failure as 0 rather than throwing. Converting that to an
            ' exception sends control to the rollback path.
            If Archiviazione <= 0 Then Throw New Exception("er_ArchiviaDocOrdineAcquisto")

            DBDataTran.Commit()
            ' Clearing each transaction right after its commit stops the catch block from trying
            ' to roll back a transaction that has already been committed.
            DBDataTran = Nothing
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBData.Close()
            DbArchivio.Close()

            Return Archiviazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rolls back only the transactions still pending, in the same order they were opened.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()

            Return False
        Finally
            ' Closes whichever connections are still open, whether the method succeeded or failed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DbArchivio.State <> ConnectionState.Closed Then DbArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's connections and transactions. It replaces or supersedes any earlier
    ''' archived copy, saves the new file, flags the header as printed and queues the document for
    ''' mail. It returns the new archive code, or False (0) after logging an error.
    ''' </summary>
    Public Function ArchiviaDocOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveOrdine As String, ByVal IndirizzoFileTemporaneo As String, ByVal InsInAreaTransitoInvioMail As Boolean, ByVal InsertAllegato As Boolean, ByVal OriginalUploadedFile As String, ByVal DocumentoFirmato As Boolean) As Integer
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim FunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)

            Dim TestataOrdAcquisto As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' A non-positive key means the order header was not found.
            If TestataOrdAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto")

            'Recupero il TIPODOCUMENTO
            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            ' The order's purchase reason (causale) selects the archive document type through the
            ' ORDACQ mapping. A missing reason or a missing mapping aborts the archiving.
            Dim Causale As FunzioniAnagrafiche.CausaleAcquisto = Anagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, TestataOrdAcquisto.Causale)
            If Causale.Codice = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataOrdAcquisto.Causale)
            Dim TipoDocumento As String = Documentale.RecuperaTipoDoc_DaCausale(DBdata, DBdataTran, "ORDACQ", FunzioniAnagrafiche.TipoCausale.Acquisto, Causale.TipoCausale, Causale.Codice)
            If TipoDocumento Is Nothing OrElse TipoDocumento = "" Then Throw New Exception("Er_RecuperaTipoDoc_DaCausale_ORDACQ_" & TestataOrdAcquisto.Causale)

            'Recupero le ultime informazioni sul documento salvato
            Dim DocumentProperty As FunzioniDocumentale.DocumentProperty = Documentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, TestataOrdAcquisto.Chiave, "ORDINEACQUISTO")
            ' Codice > 0 means an earlier archived copy exists for this order. Versione -1 marks a
            ' copy that is deleted outright. Any other version is kept, but its pending entries in
            ' the mail-sending and transit areas are removed.
            If DocumentProperty.Codice > 0 Then
                If DocumentProperty.Versione = -1 Then
                    'Cancello fisicamente il documento perchè non è ancora stato inviato nessun messaggio di promemoria vendita
                    If Not Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocumentProperty) Then Throw New Exception("er_EliminaFile_" & DocumentProperty.Codice)
                Else
                    If Not FunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, DocumentProperty.Codice & "", False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocumentProperty.Codice)
                    If Not FunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, DocumentProperty.Codice & "", False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocumentProperty.Codice)
                End If
            End If

            'Calcolo il numero Versione
            Dim NumeroVersione As Integer = 0
            ' No earlier copy gives version 0. An earlier version v gives v + 1, so version 2
            ' becomes 3. A deleted copy at -1 gives 0 again.
            If DocumentProperty.Codice > 0 Then NumeroVersione = DocumentProperty.Versione + 1

            'Costruisco il FILENAME
            Dim FILENAME As String = ""
            Dim ExtFilename As String = ""

            FILENAME = "ORA_" & TestataOrdAcquisto.NumeroOrdine
            ' Version 0 has no suffix. Order 15 at version 3 becomes "ORA_15_3".
            If NumeroVersione > 0 Then FILENAME = FILENAME & "_" & NumeroVersione
            If InsertAllegato AndAlso OriginalUploadedFile <> "" Then
                ' The extension is taken after the last dot of the uploaded name, so "scan.v2.PDF"
                ' gives "PDF". A name with no dot makes LastIndexOf return -1, and the whole name
                ' becomes the extension.
                ExtFilename = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                FILENAME = FILENAME & "." & ExtFilename
            Else
                ' Without an uploaded attachment, the file is the generated PDF.
                ExtFilename = "pdf"
                FILENAME = FILENAME & ".pdf"
            End If


            Dim DescrizioneDocumento As String = ""
            ' Only "IT", in any letter case, gives the Italian description. Every other language
            ' gets English.
            If Login.Lingua.ToUpper = "IT" Then
                ' DataOrdine must be an 8-digit yyyyMMdd string. Any other format makes ParseExact
                ' throw, and the archiving fails. It is shown as dd/MM/yyyy.
                DescrizioneDocumento = "Ordine acquisto " & TestataOrdAcquisto.NumeroOrdine & " del " & DateTime.ParseExact(TestataOrdAcquisto.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                DescrizioneDocumento = "Purchase order " & TestataOrdAcquisto.NumeroOrdine & " date " & DateTime.ParseExact(TestataOrdAcquisto.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            ' Folder and key type under which the order's archived copies are looked up,
            ' superseded and stored.
            Dim Percorso As String = "ORDINEACQUISTO"

            ' SalvaFile writes through both connections and returns the new document code. The
            ' file name first goes through Utility.ValidateString with the NomeFile match type.
            Dim Archiviazione As Integer = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(FILENAME, TelnoVan.TelnoVan.MatchType.NomeFile), IndirizzoFileTemporaneo, TestataOrdAcquisto.Chiave, DescrizioneDocumento, TipoDocumento, TestataOrdAcquisto.NumeroOrdine, Percorso, TestataOrdAcquisto.Chiave, Login.Utente, NumeroVersione, ExtFilename, TestataOrdAcquisto.DataOrdine, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataOrdAcquisto.Fornitore, 0)
            If Archiviazione <= 0 Then Throw New Exception("er_SalvaFile")

            ' Registers the supplier and purchase reason as search filters for the new document.
            ' The other filter fields are left empty or zero.
            Dim SettaFiltriOK As Boolean = Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, Archiviazione, TestataOrdAcquisto.Fornitore, "", 0, "", "", "", "", "", "", "", "", TestataOrdAcquisto.Causale, "", 0, "", 0, Nothing)
            If Not SettaFiltriOK Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            'Se esisteva un documento precedente allora setto quest'ultimo Obsoleto
            If NumeroVersione > 0 Then
                ' Only when a previous version exists, it is marked obsolete in favour of the new
                ' document code.
                Dim SettaPrecedenteObsoleto As Boolean = Documentale.SettaObsoletoXNewVersione(DBdata, DBdataTran, "ORDINEACQUISTO", TestataOrdAcquisto.Chiave, Archiviazione)
                If Not SettaPrecedenteObsoleto Then Throw New Exception("er_SettaObsoletoXNewVersione_" & Archiviazione)
            End If

            'Valorizzo il FLGSTAMPATO sulla testata.
            '   Un documento in stato DOCFIRMATO_DOCCONFERMA non viene riportato allo stato DOCPEGASO.
            If NumeroVersione > -1 Then
                ' A signed or confirmed upload sets DocFirmato_DocConferma; otherwise the
                ' system-generated state DocumentoPegaso is used.
                Dim FlagStampa As FunzioniDocumentale.StatoStampaDocumento = If(DocumentoFirmato, FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma, FunzioniDocumentale.StatoStampaDocumento.DocumentoPegaso)

                ' AndAlso binds tighter than OrElse. The flag is written when the header is not
                ' yet printed, or when it is DocumentoPegaso and the new flag is
                ' DocFirmato_DocConferma. A header already signed is never moved back to
                ' DocumentoPegaso.
                If TestataOrdAcquisto.Stampato = FunzioniDocumentale.StatoStampaDocumento.NonStampato OrElse TestataOrdAcquisto.Stampato = FunzioniDocumentale.StatoStampaDocumento.DocumentoPegaso AndAlso FlagStampa = FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma Then
                    Dim SettaStampato As Boolean = SettaFlagStampatoTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, FlagStampa)
                    If Not SettaStampato Then Throw New Exception("er_SettaFlagStampatoTestataOrdineAcquisto")
                End If
            End If

            'Inserisco il documento nell'area di transito per l'invio mail
            If InsInAreaTransitoInvioMail Then
                'Inserimento in lista da confermare
                Dim InserimentoInListaOk As Boolean = FunzioniInvioDocumenti.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, Archiviazione)
                ' With mail queuing requested, the new document goes to the transit area awaiting
                ' confirmation instead of having its send state computed.
                If Not InserimentoInListaOk Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")
            ElseIf NumeroVersione > -1 Then
                'Aggiornare lo Stato_invio a seconda di come si trova la testata
                Dim StatoInvio As FunzioniDocumentale.StatoInvioDocumento = Documentale.CalcolaStatoInvioDocumento(DBdata, DBdataTran, Archiviazione)
                Dim SettaStatoInvio As Boolean = Documentale.SettaStatoInvioDocumento(DBdata, DBdataTran, Archiviazione, StatoInvio)
                If Not SettaStatoInvio Then Throw New Exception("er_SettaStatoInvioDocumento")
            End If

            ' Optionally also lists the archived file among the order's attachments under the
            ' ORDINEACQUISTO type.
            If InsertAllegato Then
                Dim InserimentoRigaAllegatoRiuscito As Integer = InserisciRigaAllegato(DBdata, DBdataTran, TestataOrdAcquisto.Chiave, Archiviazione, DescrizioneDocumento, "ORDINEACQUISTO")
                If InserimentoRigaAllegatoRiuscito <= 0 Then Throw New Exception("er_InserisciRigaAllegato")
            End If

            Return Archiviazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' False converts to 0 for the Integer result, which the wrapper treats as failure.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same two-connection, two-transaction wrapper as ArchiviaDocOrdineAcquisto, used for a
    ''' supplier's order confirmation. Commits both transactions only on a positive document code.
    ''' </summary>
    Public Function ArchiviaConfermaOrdineFornitore(ByVal ChiaveOrdine As String, ByVal TipoDocumento As String, ByVal IndirizzoFileTemporaneo As String, ByVal OriginalUploadedFile As String) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DbArchivio As New OdbcConnection
        Dim DBArchTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()
            DBArchTran = DbArchivio.BeginTransaction()

            Dim Archiviazione As Integer = ArchiviaConfermaOrdineFornitore(DBData, DBDataTran, DbArchivio, DBArchTran, ChiaveOrdine, TipoDocumento, IndirizzoFileTemporaneo, OriginalUploadedFile)
            ' The order key is included in the error text so the failing order can be identified
            ' in the log.
            If Archiviazione <= 0 Then Throw New Exception("er_ArchiviaConfermaOrdineFornitore_" & ChiaveOrdine)

            DBDataTran.Commit()
            DBDataTran = Nothing
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBData.Close()
            DbArchivio.Close()

            Return Archiviazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()

            ' False converts to 0 for the Integer result.
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DbArchivio.State <> ConnectionState.Closed Then DbArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Archives the supplier confirmation under its own folder, separate from the order's own
    ''' copies. The caller supplies the document type instead of it being derived from the purchase
    ''' reason.
    ''' </summary>
    Public Function ArchiviaConfermaOrdineFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveOrdine As String, ByVal TipoDocumento As String, ByVal IndirizzoFileTemporaneo As String, ByVal OriginalUploadedFile As String) As Integer
        Try
            Dim Documentale As New FunzioniDocumentale(Login)
            Dim FunzioniInvioDocumenti As New FunzioniInvioDocumenti(Login)

            'Recupero Informazioni primarie necessarie per il salvataggio
            If TipoDocumento Is Nothing OrElse TipoDocumento = "" Then Throw New Exception("er_TipoDocumento")
            ' ORAC is used for the previous-copy lookup, for saving, and for marking the old
            ' version obsolete. Confirmations therefore version independently of the order
            ' documents.
            Dim Percorso As String = "ORAC"


            Dim TestataOrdAcquisto As TestataOrdineAcquisto = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            If TestataOrdAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)

            'Recupero le ultime informazioni sul documento salvato
            Dim DocumentProperty As FunzioniDocumentale.DocumentProperty = Documentale.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, TestataOrdAcquisto.Chiave, Percorso)
            ' Same replacement rule as for order documents. A copy at version -1 is deleted;
            ' otherwise its pending mail and transit entries are removed.
            If DocumentProperty.Codice > 0 Then
                If DocumentProperty.Versione = -1 Then
                    'Cancello fisicamente il documento perchè non è ancora stato inviato nessun messaggio di promemoria vendita
                    If Not Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocumentProperty) Then Throw New Exception("er_EliminaFile_" & DocumentProperty.Codice)
                Else
                    If Not FunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiInvioMail(DBdata, DBdataTran, DocumentProperty.Codice & "", False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiInvioMail_" & DocumentProperty.Codice)
                    If Not FunzioniInvioDocumenti.EliminaListaDocumentiDaAreaDiTransito(DBdata, DBdataTran, DocumentProperty.Codice & "", False) Then Throw New Exception("er_EliminaListaDocumentiDaAreaDiTransito_" & DocumentProperty.Codice)
                End If
            End If

            'Calcolo il numero Versione
            Dim NumeroVersione As Integer = 0
            ' Version is 0 for the first confirmation and the previous version + 1 after that.
            If DocumentProperty.Codice > 0 Then NumeroVersione = DocumentProperty.Versione + 1

            'Costruisco il FILENAME
            Dim FILENAME As String = ""
            Dim ExtFilename As String = ""
            ' The COOF part of the name separates confirmations from order files for the same
            ' order number.
            FILENAME = "ORA_COOF_" & TestataOrdAcquisto.NumeroOrdine

            If NumeroVersione > 0 Then FILENAME = FILENAME & "_" & NumeroVersione
            ' The extension follows the uploaded file whenever one is given, independent of any
            ' attachment flag. With no upload it defaults to pdf.
            If OriginalUploadedFile <> "" Then
                ExtFilename = OriginalUploadedFile.Substring(OriginalUploadedFile.LastIndexOf(".") + 1, OriginalUploadedFile.Length - OriginalUploadedFile.LastIndexOf(".") - 1)
                FILENAME = FILENAME & "." & ExtFilename
            Else
                ExtFilename = "pdf"
                FILENAME = FILENAME & ".pdf"
            End If

            Dim DescrizioneDocumento As String = ""
            If Login.Lingua.ToUpper = "IT" Then
                ' The order date is parsed as yyyyMMdd, like the order document description, and a
                ' bad format aborts the archiving.
                DescrizioneDocumento = "Conferma ordine fornitore per ordine acquisto " & TestataOrdAcquisto.NumeroOrdine & " del " & DateTime.ParseExact(TestataOrdAcquisto.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                DescrizioneDocumento = "Supplier order confirm for purchase order " & TestataOrdAcquisto.NumeroOrdine & " date " & DateTime.ParseExact(TestataOrdAcquisto.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If

            Dim Anagrafiche As New FunzioniAnagrafiche(Login)
            ' The purchase reason is only checked for existence here. The header's reason code is
            ' what goes into the search filters.
            Dim Causale As FunzioniAnagrafiche.CausaleAcquisto = Anagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, TestataOrdAcquisto.Causale)
            If Causale.Codice = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataOrdAcquisto.Causale)

            ' Same SalvaFile call as for order documents, but with the ORAC folder and the
            ' caller's document type.
            Dim Archiviazione As Integer = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(FILENAME, TelnoVan.TelnoVan.MatchType.NomeFile), IndirizzoFileTemporaneo, TestataOrdAcquisto.Chiave, DescrizioneDocumento, TipoDocumento, TestataOrdAcquisto.NumeroOrdine, Percorso, TestataOrdAcquisto.Chiave, Login.Utente, NumeroVersione, ExtFilename, TestataOrdAcquisto.DataOrdine, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, TestataOrdAcquisto.Fornitore, 0)
            If Archiviazione <= 0 Then Throw New Exception("er_SalvaFile")

            Dim SettaFiltriOK As Boolean = Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, Archiviazione, TestataOrdAcquisto.Fornitore, "", 0, "", "", "", "", "", "", "", "", TestataOrdAcquisto.Causale, "", 0, "", 0, Nothing)
            If Not SettaFiltriOK Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            'Se esisteva un documento precedente allora setto quest'ultimo Obsoleto
            If NumeroVersione > 0 Then
                ' The earlier confirmation version becomes obsolete only when a new version above
                ' 0 is saved.
                Dim SettaPrecedenteObsoleto As Boolean = Documentale.SettaObsoletoXNewVersione(DBdata, DBdataTran, Percorso, TestataOrdAcquisto.Chiave, Archiviazione)

                If Not SettaPrecedenteObsoleto Then Throw New Exception("er_SettaObsoletoXNewVersione_" & Archiviazione)
            End If

            'Setto lo STAMPATO SULLA TESTATA ORDINE
            If NumeroVersione > -1 Then
                ' A confirmation always sets the header to DocFirmato_DocConferma, whatever its
                ' current print state.
                If Not SettaFlagStampatoTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, FunzioniDocumentale.StatoStampaDocumento.DocFirmato_DocConferma) Then Throw New Exception("er_SettaFlagStampatoTestataOrdineAcquisto")
            End If

            ' The confirmation is always added to the order's attachments, using the caller's
            ' document type.
            Dim InserimentoRigaAllegato As Integer = InserisciRigaAllegato(DBdata, DBdataTran, TestataOrdAcquisto.Chiave, Archiviazione, DescrizioneDocumento, TipoDocumento)
            If InserimentoRigaAllegato <= 0 Then Throw New Exception("er_InserisciRigaAllegato")

            Return Archiviazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a company connection with no transaction, reads the notes and closes it. On error it
    ''' returns Nothing instead of an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Function RecuperaNoteTestataOrdineAcquisto(ByVal ChiaveOrdine As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Note As ArrayList
            ' Passing Nothing as the transaction runs the note query outside any transaction.
            Dim DBDataTran As OdbcTransaction = Nothing
            Note = RecuperaNoteTestataOrdineAcquisto(DBData, DBDataTran, ChiaveOrdine, ModalitaRestituzione, NoteDaRecuperare)

            DBData.Close()

            Return Note
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already-open connection without a transaction and does not close it. It
    ''' returns Nothing after logging any error.
    ''' </summary>
    Public Function RecuperaNoteTestataOrdineAcquisto(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal NoteDaRecuperare As FunzioniCommenti.NoteDaRecuperare = FunzioniCommenti.NoteDaRecuperare.Tutte) As ArrayList
        Try
            Dim Note As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            Note = RecuperaNoteTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, ModalitaRestituzione, NoteDaRecuperare)

            Return Note
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
