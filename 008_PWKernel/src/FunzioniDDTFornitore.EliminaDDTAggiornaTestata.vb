' Deletes a supplier DDT with everything that hangs off it, and recomputes a DDT header's totals
' and reference columns from its rows. EliminaDDTFornitore deletes the rows one by one and
' collects the distinct linked order keys. It then removes return-residue links, extra parameters,
' notes, attachments and finally the header, and after that refreshes order billing progress,
' optional module tables and any linked automatic DDT. The parameterless-transaction wrappers open
' their own connection, call the overload that takes a connection and transaction, and commit or
' roll back themselves. The overloads that receive a transaction never commit or roll back, and
' every method logs any exception and returns False instead of propagating it.
Imports System.Drawing.Printing

Partial Public Class FunzioniDDTFornitore

#Region " Eliminazione DDTFornitore "

    ''' <summary>
    ''' Header, rows, notes, links and module tables are deleted through DBdata/DBdataTran,
    ''' attachments also through DBArchivio/DBArchivioTran, and dbDataRead is used for row deletion
    ''' and the module check. On False, statements already executed remain pending in the caller's
    ''' transactions, because this method neither commits nor rolls back.
    ''' </summary>
    Public Function EliminaDDTFornitore(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        Try
            ' A single instance serves both the per-row residue unlinking and the final SlegaDDT
            ' call.
            Dim objFunzioniResiComm As New FunzioniResiComm(Login)

            ' Recupero testata DDT
            Dim objTestataOri As TestataDDTFornitore = RecuperaTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT)
            ' The header is loaded before anything is deleted, so a missing DDT (key not positive)
            ' aborts with no changes. The loaded header is also handed to each row deletion.
            If objTestataOri.Chiave <= 0 Then Throw New Exception("er_objTestataOri_" & ChiaveDDT)
            Dim objFunzioniParametriAggiuntivi As New FunzioniParametriAggiuntivi(Login)


            ' Recupero righe DDT
            Dim objListTestateOrdineAcquistoDaAggiornare As New ArrayList
            Dim objListTestateOrdineContoLavoroDaAggiornare As New ArrayList
            ' Rows are read in the same transaction before any deletion, so the loop works on a
            ' fixed snapshot of the DDT's rows.
            Dim objListRigheDDT As ArrayList = RecuperaRigheDDTFornitore(DBdata, DBdataTran, ChiaveDDT, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")
            Dim blnIsDeleted As Boolean
            ' A single list is passed to every row deletion, so whatever those calls put into it
            ' accumulates across all rows of the DDT.
            Dim objListRigheCostoVoce As New ArrayList


            ' Elimino righe DDT
            For Each objRigaDDT As RigaDDT In objListRigheDDT

                ' A single failing row aborts the whole deletion through the Catch below.
                blnIsDeleted = EliminaRigaDDTFornitore(dbDataRead, DBdata, DBdataTran, objRigaDDT, False, False, objTestataOri, objListRigheCostoVoce)
                If Not blnIsDeleted Then Throw New Exception("er_EliminaRigaDDTFornitore")

                ' Only positive order keys of type Acquisto or ContoLavoro are tracked. Example:
                ' rows on purchase orders 5, 5 and 7 leave the list as {5, 7}.
                If objRigaDDT.ChiaveOrdine > 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                    If Not objListTestateOrdineAcquistoDaAggiornare.Contains(objRigaDDT.ChiaveOrdine) Then
                        objListTestateOrdineAcquistoDaAggiornare.Add(objRigaDDT.ChiaveOrdine)
                    End If
                ElseIf objRigaDDT.ChiaveOrdine > 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    If Not objListTestateOrdineContoLavoroDaAggiornare.Contains(objRigaDDT.ChiaveOrdine) Then
                        objListTestateOrdineContoLavoroDaAggiornare.Add(objRigaDDT.ChiaveOrdine)
                    End If
                End If

                ' Elimino il legame DDT - Reso 
                If objRigaDDT.ChiaveRigaReso > 0 Then

                    ' recupero il Residuo Reso collegato a quella Riga Fornitore
                    ' Controllo se è collegato alla riga di quel DDT
                    Dim objResiduoResoDaUscireReso As FunzioniResiComm.ResiduoRigaReso
                    ' The residue is looked up by both the return row key and this DDT row's key.
                    ' It is cleared only when its ChiaveDDTFor is non-zero, so rows whose residue
                    ' is not tied to this DDT are left alone.
                    objResiduoResoDaUscireReso = objFunzioniResiComm.RecuperaResiduoRigaReso(DBdata, DBdataTran, objRigaDDT.ChiaveRigaReso, objRigaDDT.Chiave)
                    If objResiduoResoDaUscireReso.ChiaveDDTFor <> 0 Then

                        ' svuoto i campi riferiti alla riga fornitore per il tipo a magazzino
                        If Not objFunzioniResiComm.EliminaResiduoRigaReso(DBdata, DBdataTran, objRigaDDT.ChiaveRigaReso, objRigaDDT.Chiave) Then Throw New Exception("er_EliminaResiduoRigaReso_" & objRigaDDT.ChiaveRigaReso & "_" & objRigaDDT.Chiave)

                    End If

                End If
            Next


            ' Eliminazione parametri aggiuntivi
            If Not objFunzioniParametriAggiuntivi.EliminaParametriAgg(DBdata, DBdataTran, "dt_ddtfor_head_pa", FunzioniParametriAggiuntivi.keyType.KEY1, ChiaveDDT, 1) Then Throw New Exception("er_EliminaParamAggDDTFornitore_KDDT_" & ChiaveDDT)


            ' Eliminazione Note Testata DDT
            Dim objListNoteTestata As ArrayList = RecuperaNoteTestataDDTFornitore(DBdata, DBdataTran, ChiaveDDT, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            ' The notes list may come back as Nothing, so the loop is guarded instead of assuming
            ' an empty list.
            If Not objListNoteTestata Is Nothing Then
                For Each objNota As FunzioniCommenti.Nota In objListNoteTestata
                    If Not EliminaNotaTestataDDTFornitore(DBdata, DBdataTran, objNota.Chiave) Then Throw New Exception("er_EliminaNotaTestataDDTFornitore_" & objNota.Chiave)
                Next
            End If


            ' elimino DDT Fornitore allegati
            Dim objAllegato As AllegatoDDT
            Dim return_value As Boolean

            ' Each attachment is removed individually, and any single failure aborts the delete.
            Dim objListAllegati As ArrayList = RecuperaListaAllegati(DBdata, DBdataTran, ChiaveDDT)
            For Each objAllegato In objListAllegati
                return_value = EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, objAllegato.Chiave)
                If Not return_value Then Throw New Exception("er_EliminaAllegato")
            Next


            ' *** Eliminazione delle riferimento del DDT ***
            Dim objDeleteFields As New Specialized.StringCollection
            ' The header is deleted only after all of its children (rows, parameters, notes,
            ' attachments) have been removed.
            objDeleteFields.Add("CHIAVE=" & ChiaveDDT)
            ' Exactly one header row must be affected. Zero (already gone) or more than one is
            ' treated as an error.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ddtfor_head", objDeleteFields, True) <> 1 Then Throw New Exception("er_EliminaDDTFornitore")


            ' *** Aggiornamento avanzamento bollettazione delle eventuali Testate Ordine Acquisto collegate alle Righe DDT eliminate ***
            If objListTestateOrdineAcquistoDaAggiornare.Count > 0 Then
                Dim objFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
                For Each ChiaveOrdine As Integer In objListTestateOrdineAcquistoDaAggiornare
                    If Not objFunzioniOrdiniAcquisto.AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineAcquisto")
                Next
            End If


            ' *** Aggiornamento avanzamento bollettazione delle eventuali Testate Ordine Conto Lavoro collegate alle Righe DDT eliminate ***
            If objListTestateOrdineContoLavoroDaAggiornare.Count > 0 Then
                Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
                For Each ChiaveOrdine As Integer In objListTestateOrdineContoLavoroDaAggiornare
                    If Not objFunzioniOrdiniContoLavoro.AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataOrdineContoLavoro")
                Next
            End If


            ' Verifico se abilitato Modulo GARROREL_BTSYS
            Dim blnAbilitatoGarrorel_BTSys As Boolean = Utility.DoesTableExists(dbDataRead, "garrorel_ddtfor_btsis_head", False)
            Dim strSQL As String = ""
            Dim objComm As Odbc.OdbcCommand = Nothing
            If blnAbilitatoGarrorel_BTSys Then
                ' Module headers are tied to this DDT through CHIAVEPEGASO. There can be zero or
                ' several of them, and each is removed together with its rows and extra
                ' parameters.
                strSQL = "SELECT CHIAVE FROM garrorel_ddtfor_btsis_head WHERE CHIAVEPEGASO=" & ChiaveDDT
                objComm = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
                Dim objDataAdapter As New Odbc.OdbcDataAdapter(objComm)
                Dim objDataTable As New DataTable
                objDataAdapter.Fill(objDataTable)
                For Each objRow As DataRow In objDataTable.Rows
                    objDeleteFields = New Specialized.StringCollection
                    ' Concatenating with "" turns a DBNull key into an empty string before Trim,
                    ' so building the condition never throws on null.
                    objDeleteFields.Add("CHIAVE=" & (objRow.Item("CHIAVE") & "").Trim)
                    ' Here only a negative result counts as failure, so deleting zero rows is
                    ' accepted, unlike the header delete above, which demands exactly one.
                    If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_ddtfor_btsis_head", objDeleteFields, True) < 0 Then Throw New Exception("er_DeleteGarrorel_BTSysHead_" & (objRow.Item("CHIAVE") & "").Trim)
                    objDeleteFields = New Specialized.StringCollection
                    ' Rows and extra parameters point to the module header through KTESTATA, using
                    ' the same key just deleted.
                    objDeleteFields.Add("KTESTATA=" & (objRow.Item("CHIAVE") & "").Trim)
                    If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_ddtfor_btsis_rows", objDeleteFields, True) < 0 Then Throw New Exception("er_DeleteGarrorel_BTSysRows_" & (objRow.Item("CHIAVE") & "").Trim)
                    objDeleteFields = New Specialized.StringCollection
                    objDeleteFields.Add("KTESTATA=" & (objRow.Item("CHIAVE") & "").Trim)
                    If Utility.DeleteRecord(DBdata, DBdataTran, "garrorel_ddtfor_btsis_pagg", objDeleteFields, True) < 0 Then Throw New Exception("er_DeleteGarrorel_BTSysPAgg_" & (objRow.Item("CHIAVE") & "").Trim)
                Next
            End If


            ' *** Aggiornamento dell'eventuale DDT Automatico collegato ***
            If Not objFunzioniResiComm.SlegaDDT(DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_SlegaDDT_" & ChiaveDDT)


            ' Reached only when every step above succeeded.
            EliminaDDTFornitore = True

        Catch ex As Exception
            ' Failures are logged with the current user and reported as False. The exception
            ' message carries the failing step's code, for example er_EliminaAllegato.
            Utility.LogRecord(ex, Login.Utente)
            EliminaDDTFornitore = False
        End Try
    End Function

#End Region

#Region " Aggiornamento Testata DDT "

    ''' <summary>
    ''' Ricalcola del toltale del DDT Fornitore in funzione delle singole righe
    ''' </summary>
    ''' <param name="ChiaveDDT">Chiave DDT</param>
    ''' <returns>Booleano di risposta all'operazione</returns>
    Public Function AggiornaTestataDDTFornitore(ByVal ChiaveDDT As Integer) As Boolean
        ' This overload owns its connection and transaction and opens them from the company
        ' connection string of Login.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'Apertura delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            ' All work is done by the transactional overload, and the commit happens only when it
            ' returns True.
            If Not AggiornaTestataDDTFornitore(DBData, DBTran, ChiaveDDT) Then Throw New Exception("er_AggiornaTestataDDTFornitore")

            'commit della transazione
            DBTran.Commit()
            DBData.Close()

            AggiornaTestataDDTFornitore = True

        Catch ex As Exception

            ' DBTran is still Nothing if Open or BeginTransaction failed, so there may be nothing
            ' to roll back.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AggiornaTestataDDTFornitore = False

        Finally
            ' Closes the connection when an exception skipped the Close after Commit.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Ricalcola il totale del DDT Fornitore in funzione delle singole righe
    ''' </summary>
    ''' <param name="DBdata">Oggetto OdbcConnection della base dati</param>
    ''' <param name="DBdataTran">Oggetto OdbcTransaction della transazione sulla base dati</param>
    ''' <param name="ChiaveDDT">Chiave Testata DDT</param>
    ''' <returns>Booleano di risposta all'operazione</returns>
    Public Function AggiornaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer) As Boolean
        ' Recomputes TOTALE, TOTALEAMAGAZZINO and the three reference columns from the current
        ' rows. It looks up order numbers for the linked orders and then pushes per-job totals to
        ' the job cost records. The caller owns the transaction.
        Try
            Dim objFunzioniOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim objFunzioniOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim Totale As Double = 0
            Dim TotaleMagazzino As Double = 0
            Dim ImportoRiga As Double = 0
            Dim Riferimenti As String = ""
            Dim ListaChiaviOrdiniAcquisto As New ArrayList
            Dim ListaChiaviOrdiniContoLavoro As New ArrayList
            ' Maps job code to the summed row amount for that job. Rows without a job code go to
            ' TotaleMagazzino instead.
            Dim htTotaliPerCommessa As New Hashtable
            Dim objRigheDDTFornitore As ArrayList = RecuperaRigheDDTFornitore(DBdata, DBdataTran, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")
            For Each objRigaDDT As RigaDDT In objRigheDDTFornitore
                ' A row's amount is quantity times price in the DDT currency. Example: 3 × 12.5 =
                ' 37.5, added to Totale.
                ImportoRiga = objRigaDDT.Quantita * objRigaDDT.PrezzoInValutaDDT
                Totale += ImportoRiga

                ' Unlike the delete path, any non-zero order key qualifies here, and duplicates
                ' are skipped so each order is looked up once.
                If objRigaDDT.ChiaveOrdine <> 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                    If Not ListaChiaviOrdiniAcquisto.Contains(objRigaDDT.ChiaveOrdine) Then ListaChiaviOrdiniAcquisto.Add(objRigaDDT.ChiaveOrdine)
                ElseIf objRigaDDT.ChiaveOrdine <> 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    If Not ListaChiaviOrdiniContoLavoro.Contains(objRigaDDT.ChiaveOrdine) Then ListaChiaviOrdiniContoLavoro.Add(objRigaDDT.ChiaveOrdine)
                End If

                If Trim(objRigaDDT.CodiceCommessa) <> "" Then
                    ' A job code is appended with a trailing comma only if it is not already one of
                    ' the listed codes, so codes appear once in first-seen order.
                    If ("," & Riferimenti).IndexOf("," & objRigaDDT.CodiceCommessa & ",") = -1 Then Riferimenti &= objRigaDDT.CodiceCommessa & ","
                End If

                ' Each row's amount goes either to one job's total or to the warehouse total,
                ' never both, while Totale gets all of it. Example: job A 10, job A 5 and a row
                ' without a job 20 give {A: 15}, TotaleMagazzino 20 and Totale 35.
                If Trim(objRigaDDT.CodiceCommessa) <> "" Then
                    If htTotaliPerCommessa.ContainsKey(objRigaDDT.CodiceCommessa) Then
                        htTotaliPerCommessa.Item(objRigaDDT.CodiceCommessa) += ImportoRiga
                    Else
                        htTotaliPerCommessa.Add(objRigaDDT.CodiceCommessa, ImportoRiga)
                    End If
                Else
                    TotaleMagazzino += ImportoRiga
                End If
            Next
            ' Drops the trailing comma left by the append logic. Example: "C1,C2," becomes
            ' "C1,C2", and an empty string stays empty.
            If Riferimenti.EndsWith(",") Then Riferimenti = Riferimenti.Remove(Riferimenti.Length - 1, 1)


            Dim objTestataOrdineAcquisto As FunzioniOrdiniAcquisto.TestataOrdineAcquisto
            Dim StrRiferimentoDeiNumeriOrdiniAcquisto As String = ""
            If ListaChiaviOrdiniAcquisto.Count > 0 Then
                For Each ChiaveOrdine As Integer In ListaChiaviOrdiniAcquisto
                    ' Every referenced order header must exist, otherwise the whole update fails.
                    ' Order numbers are joined with commas in first-seen order.
                    objTestataOrdineAcquisto = objFunzioniOrdiniAcquisto.RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
                    If objTestataOrdineAcquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineAcquisto")
                    StrRiferimentoDeiNumeriOrdiniAcquisto &= objTestataOrdineAcquisto.NumeroOrdine & ","
                Next
            End If
            Dim objTestataOrdineContoLavoro As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro
            Dim StrRiferimentoDeiNumeriOrdiniContoLavoro As String = ""
            If ListaChiaviOrdiniContoLavoro.Count > 0 Then
                For Each ChiaveOrdine As Integer In ListaChiaviOrdiniContoLavoro
                    objTestataOrdineContoLavoro = objFunzioniOrdiniContoLavoro.RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdine)
                    If objTestataOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineContoLavoro")
                    StrRiferimentoDeiNumeriOrdiniContoLavoro &= objTestataOrdineContoLavoro.NumeroOrdine & ","
                Next
            End If
            ' Both order-number lists get their trailing comma trimmed the same way as the job
            ' references.
            If StrRiferimentoDeiNumeriOrdiniContoLavoro.EndsWith(",") Then StrRiferimentoDeiNumeriOrdiniContoLavoro = StrRiferimentoDeiNumeriOrdiniContoLavoro.Remove(StrRiferimentoDeiNumeriOrdiniContoLavoro.Length - 1, 1)
            If StrRiferimentoDeiNumeriOrdiniAcquisto.EndsWith(",") Then StrRiferimentoDeiNumeriOrdiniAcquisto = StrRiferimentoDeiNumeriOrdiniAcquisto.Remove(StrRiferimentoDeiNumeriOrdiniAcquisto.Length - 1, 1)


            Dim strSql As String = "UPDATE dt_ddtfor_head"
            strSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSql &= " PWUTENTE=?,"
            strSql &= " PWPROGRAMMA=?,"
            ' Rounding to 6 decimals and turning a comma into a dot makes the value a SQL numeric
            ' literal even when the current culture writes decimals with a comma. Example: 37,5
            ' becomes 37.5.
            strSql &= " TOTALE=" & Math.Round(Totale, 6).ToString.Replace(",", ".") & ","
            strSql &= " TOTALEAMAGAZZINO=" & Math.Round(TotaleMagazzino, 6).ToString.Replace(",", ".") & ","
            ' The reference strings are run through Utility.ValidateString in Dizionario mode
            ' before being placed between quotes.
            strSql &= " RIFERIMENTICOMMESSE='" & Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.Dizionario) & "',"
            strSql &= " RIFERIMENTINUMEROORDINICONTOLAVORO='" & Utility.ValidateString(StrRiferimentoDeiNumeriOrdiniContoLavoro, TelnoVan.TelnoVan.MatchType.Dizionario) & "',"
            strSql &= " RIFERIMENTINUMEROORDINIACQUISTO='" & Utility.ValidateString(StrRiferimentoDeiNumeriOrdiniAcquisto, TelnoVan.TelnoVan.MatchType.Dizionario) & "'"
            strSql &= " WHERE CHIAVE=" & ChiaveDDT
            ' ODBC parameters are positional, so the two AddWithValue calls must follow the order
            ' of the "?" marks (user, then program). The names themselves are not used for
            ' matching.
            Dim objComm As New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            objComm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objComm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one header must be updated. Zero affected rows means the DDT key does not
            ' exist.
            If objComm.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTestataDDTFornitore")

            ' Aggiornamento costi
            If htTotaliPerCommessa.Count > 0 Then
                Dim objFunzioniCommessa As New FunzioniCommessa(Login)
                ' Enumerating a Hashtable yields DictionaryEntry items, read late-bound through
                ' KEY and VALUE, and the order of jobs is not defined.
                For Each objElement In htTotaliPerCommessa
                    If Not objFunzioniCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, ChiaveDDT, FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.DDTFornitore, objElement.KEY, FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Bollettato, objElement.VALUE) Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ricalcolo del toltale del DDT Fornitore in funzione delle singole righe
    ''' </summary>
    ''' <param name="DBdata">Oggetto OdbcConnection della base dati</param>
    ''' <param name="DBdataTran">Oggetto OdbcTransaction della transazione sulla base dati</param>
    ''' <param name="ChiaveDDT">Chiave Testata DDT</param>
    ''' <returns>Booleano di risposta all'operazione</returns>
    Public Function AggiornaTestataDDTFornitore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As Integer, ByVal RiferimentiNumeroOrdiniAcquisto As String, ByVal RiferimentiNumeroOrdiniContoLavoro As String) As Boolean
        Try
            Dim Totale As Double = 0
            Dim TotaleMagazzino As Double = 0
            Dim ImportoRiga As Double = 0
            Dim Riferimenti As String = ""
            Dim ListaChiaviOrdiniAcquisto As New ArrayList
            Dim ListaChiaviOrdiniContoLavoro As New ArrayList
            Dim htTotaliPerCommessa As New Hashtable
            Dim objRigheDDTFornitore As ArrayList = RecuperaRigheDDTFornitore(DBdata, DBdataTran, ChiaveDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, True, "", "", "", "")
            For Each objRigaDDT As RigaDDT In objRigheDDTFornitore
                ' The amount per row and the running totals follow the same rule as the
                ' two-argument overload.
                ImportoRiga = objRigaDDT.Quantita * objRigaDDT.PrezzoInValutaDDT
                Totale += ImportoRiga

                If objRigaDDT.ChiaveOrdine <> 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.Acquisto Then
                    If Not ListaChiaviOrdiniAcquisto.Contains(objRigaDDT.ChiaveOrdine) Then ListaChiaviOrdiniAcquisto.Add(objRigaDDT.ChiaveOrdine)
                ElseIf objRigaDDT.ChiaveOrdine <> 0 AndAlso objRigaDDT.TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro Then
                    If Not ListaChiaviOrdiniContoLavoro.Contains(objRigaDDT.ChiaveOrdine) Then ListaChiaviOrdiniContoLavoro.Add(objRigaDDT.ChiaveOrdine)
                End If

                ' A job code is added only when it is not already listed, which keeps the
                ' references unique in first-seen order.
                If Trim(objRigaDDT.CodiceCommessa) <> "" Then
                    If ("," & Riferimenti).IndexOf("," & objRigaDDT.CodiceCommessa & ",") = -1 Then Riferimenti &= objRigaDDT.CodiceCommessa & ","
                End If

                ' The split between job totals and the warehouse total is the same as in the
                ' two-argument overload.
                If Trim(objRigaDDT.CodiceCommessa) <> "" Then
                    If htTotaliPerCommessa.ContainsKey(objRigaDDT.CodiceCommessa) Then
                        htTotaliPerCommessa.Item(objRigaDDT.CodiceCommessa) += ImportoRiga
                    Else
                        htTotaliPerCommessa.Add(objRigaDDT.CodiceCommessa, ImportoRiga)
                    End If
                Else
                    TotaleMagazzino += ImportoRiga
                End If
            Next
            ' Trims the trailing comma from the job references.
            If Riferimenti.EndsWith(",") Then Riferimenti = Riferimenti.Remove(Riferimenti.Length - 1, 1)

            Dim strSql As String = "UPDATE dt_ddtfor_head"
            strSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSql &= " PWUTENTE=?,"
            strSql &= " PWPROGRAMMA=?,"
            strSql &= " TOTALE=" & Math.Round(Totale, 6).ToString.Replace(",", ".") & ","
            strSql &= " TOTALEAMAGAZZINO=" & Math.Round(TotaleMagazzino, 6).ToString.Replace(",", ".") & ","
            strSql &= " RIFERIMENTICOMMESSE='" & Utility.ValidateString(Riferimenti, TelnoVan.TelnoVan.MatchType.Dizionario) & "',"
            ' The caller's strings go through ValidateString unchanged, so any comma trimming is
            ' up to the caller.
            strSql &= " RIFERIMENTINUMEROORDINICONTOLAVORO='" & Utility.ValidateString(RiferimentiNumeroOrdiniContoLavoro, TelnoVan.TelnoVan.MatchType.Dizionario) & "',"
            strSql &= " RIFERIMENTINUMEROORDINIACQUISTO='" & Utility.ValidateString(RiferimentiNumeroOrdiniAcquisto, TelnoVan.TelnoVan.MatchType.Dizionario) & "'"
            strSql &= " WHERE CHIAVE=" & ChiaveDDT
            Dim objComm As New Odbc.OdbcCommand(strSql, DBdata, DBdataTran)
            objComm.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            objComm.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' As in the other overload, the update must touch exactly one header row.
            If objComm.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaTestataDDTFornitore")

            ' Aggiornamento costi
            If htTotaliPerCommessa.Count > 0 Then
                Dim objFunzioniCommessa As New FunzioniCommessa(Login)
                For Each objElement In htTotaliPerCommessa
                    ' Per-job totals are sent as Bollettato costs for this DDT, exactly as in the
                    ' two-argument overload.
                    If Not objFunzioniCommessa.AggiornaTotaleCostiPerCommessa(DBdata, DBdataTran, ChiaveDDT, FunzioniCommessa.TipoChiaveTotaleCostiPerCommessa.DDTFornitore, objElement.KEY, FunzioniCommessa.TipoCostoTotaleCostiPerCommessa.Bollettato, objElement.VALUE) Then Throw New Exception("er_AggiornaTotaleCostiPerCommessa")
                Next
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Avanzamento della fatturazione "

    ''' <summary>
    ''' Aggiorna l'avanzamento della fatturazione del DDT Fornitore
    ''' </summary>
    ''' <param name="ChiaveDDT">Chiave DDT Fornitore</param>
    ''' <returns>Booleano di risposta all'operazione</returns>
    Public Function AggiornaAvanzamentoFatturazioneTestataDDTFornitore(ByVal ChiaveDDT As Integer) As Boolean
        ' This wrapper owns its connection and transaction and delegates to the overload that
        ' takes a connection and transaction.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            'Apertura delle transazioni
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            ' A False result is turned into an exception, so it ends in the rollback below rather
            ' than a commit.
            Dim RSP As Boolean = AggiornaAvanzamentoFatturazioneTestataDDTFornitore(DBData, DBTran, ChiaveDDT)
            If RSP = False Then Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTFornitore")

            'commit della transazione
            DBTran.Commit()
            DBData.Close()

            ' RSP can only be True at this point, since False already threw.
            AggiornaAvanzamentoFatturazioneTestataDDTFornitore = RSP

        Catch ex As Exception

            ' DBTran is Nothing when the failure happened before the transaction started.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AggiornaAvanzamentoFatturazioneTestataDDTFornitore = False

        Finally
            ' Guarantees the connection is closed on both the success and the failure paths.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
