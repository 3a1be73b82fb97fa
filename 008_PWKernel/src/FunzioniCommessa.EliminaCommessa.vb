Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCommessa

    ''' <summary>
    ''' Checks, in a fixed order, the tables that can still reference the order. It returns the code
    ''' of the first table with a match, "" when none matches, and "er_ControllaUtilizzoCommessa"
    ''' when a query fails. Only rows with an empty or current-company DITTA and an empty or null
    ''' STATO are counted.
    ''' </summary>
    Public Function ControllaUtilizzoCommessa(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String) As String
        Try
            Dim strSQL As String = "SELECT COALESCE(COUNT(*), 0) FROM dt_commes_detail_tmp WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' The code is trimmed and filtered through ValidateString with AlphaNumeric_ before it
            ' is put into the SQL text. Every query below does the same.
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"

            Dim dbCMD As Odbc.OdbcCommand = Nothing
            ' When a transaction is open on the connection, the command must be enlisted in it.
            ' This also lets the count see writes not yet committed by that transaction.
            If DBDataTran Is Nothing Then
                dbCMD = New Odbc.OdbcCommand(strSQL, DBData)
            Else
                dbCMD = New Odbc.OdbcCommand(strSQL, DBData, DBDataTran)
            End If

            ' The analysis table is checked first, so its code wins over every document code.
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_presenteanalisi"
            End If

            ' Only detail rows with a nonzero QUANTITAINCOMMESSA block the order. Rows with
            ' quantity 0 are removed by the deletion anyway.
            strSQL = "SELECT COALESCE(COUNT(*), 0) FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "' AND QUANTITAINCOMMESSA <> 0"
            ' The same command is reused for every query, so the connection and the transaction
            ' carry over. Only the text changes.
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitaincommessa"
            End If

            ' Purchase, subcontracting, supplier and production tables use CODICECOMMESSA. The
            ' sales tables from dt_offven on use COMMESSA.
            strSQL = "SELECT COUNT(*) FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordacq"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ordacq_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordacqtran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ordter_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordter"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ordter_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordtertran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ddtfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainddtfor"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ddtfor_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainddtfortran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainfatfor"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_fatfor_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainfatfortran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ordprz WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND CODICECOMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordprz"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_offven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainoffven"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_offven_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainoffventran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordven"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ordven_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainordventran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_allven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainallven"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_allven_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainallventran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ddtven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainddtven"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_ddtven_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainddtventran"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_fatven_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainfatven"
            End If

            strSQL = "SELECT COUNT(*) FROM dt_fatven_tran WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            strSQL += " AND COMMESSA = '" & Me.Utility.ValidateString((CodiceCommessa & "").Trim, MatchType.AlphaNumeric_) & "'"
            dbCMD.CommandText = strSQL
            If dbCMD.ExecuteScalar > 0 Then
                Return "at_quantitainfatventran"
            End If


            ' An empty string means no usage was found. Callers tell it apart from the "at_" codes
            ' and the "er_" code.
            Return ""
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and returned as a code instead of being thrown.
            Return "er_ControllaUtilizzoCommessa"
        End Try
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Funzione utilizzata per l'eliminazione di una commessa e di tutti i dettagli associati
    ''' </summary>
    ''' <param name="CodiceCommessa">Codice della commessa da eliminare</param>
    ''' ---------------------------------------------------------------------------------------
    Public Function EliminaCommessa(ByVal CodiceCommessa As String) As Boolean
        'Connessioni locali
        Dim DBData As New Odbc.OdbcConnection
        ' Second connection to the same company database. Writes and the transaction go through
        ' DBDataWrite, while DBData is passed as the read connection for the usage check and the
        ' table-existence checks, outside the transaction.
        Dim DBDataWrite As New Odbc.OdbcConnection
        Dim DBDataWriteTran As Odbc.OdbcTransaction = Nothing

        'Collegamenti per la Gestione archiviazione
        Dim DBArch As New Odbc.OdbcConnection
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
        Try
            'Apro la connessione al database aziendale
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            'Apro una connessione in scrittura, per poter iniziare una transazione 
            'nelle operazioni di scrittura
            DBDataWrite.ConnectionString = Login.DBAziendaString
            DBDataWrite.Open()
            'Apro il database di archiviazione
            DBArch.ConnectionString = Login.DBArchivioString
            DBArch.Open()

            'inizio la transazione
            DBDataWriteTran = DBDataWrite.BeginTransaction()
            DBArchTran = DBArch.BeginTransaction()

            ' The overload below does not commit or roll back. Its False is turned into an
            ' exception so the Catch rolls back both transactions.
            If Me.EliminaCommessa(DBData, DBDataWrite, DBDataWriteTran, DBArch, DBArchTran, CodiceCommessa) = False Then
                Throw New Exception("er_EliminaCommessa_" & CodiceCommessa)
            End If

            ' The archive transaction commits first, then the company one. The two commits are
            ' separate steps.
            DBArchTran.Commit()
            DBArchTran = Nothing
            DBDataWriteTran.Commit()

            DBArch.Close()
            DBDataWrite.Close()
            DBData.Close()

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            ' Both transactions are rolled back, so no partial deletion is kept in either
            ' database.
            If DBDataWriteTran IsNot Nothing Then DBDataWriteTran.Rollback()
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Return False
        Finally
            ' Closes whatever is still open, including when an Open call failed partway through.
            If DBDataWrite.State <> ConnectionState.Closed Then DBDataWrite.Close()
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on connections and transactions owned by the caller and never commits or rolls back.
    ''' It stops at the first failing step, logs it and returns False, leaving the rollback to the
    ''' caller. Dependent data is removed first: extra values, cost adjustments, cost and stock
    ''' tables, attachments, notes, details, rows, and the header last.
    ''' </summary>
    Public Function EliminaCommessa(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBArch As Odbc.OdbcConnection, ByRef DBArchTran As Odbc.OdbcTransaction, ByVal CodiceCommessa As String) As Boolean
        Try
            'Effettuo il controllo sull'eliminazione della commessa
            Dim TestoErrore As String = Me.ControllaUtilizzoCommessa(DBDataRead, CodiceCommessa)
            ' Only a failure of the usage check itself aborts the deletion here; a returned "at_"
            ' usage code is not tested on this line.
            If (TestoErrore & "").Trim = "er_ControllaUtilizzoCommessa" Then
                Throw New Exception("er_ControllaUtilizzoCommessa_" & CodiceCommessa)
            End If

            'recupero l'elenco di tutti i valori aggiuntivi della commessa
            Dim ListaValAgg As List(Of FunzioniCommessa.ValAggCommessa) = Me.RecuperaListaValoriAggiuntiviCommessa(DBData, DBDataTran, CodiceCommessa)
            ' Nothing means the read failed. An empty list is valid and simply skips the loop.
            If ListaValAgg Is Nothing Then
                Throw New Exception("er_RecuperaListaValoriAggiuntiviCommessa_" & CodiceCommessa)
            End If
            'elimino tutti i valori aggiuntivi
            For Each val As ValAggCommessa In ListaValAgg
                If Me.EliminaValoreAggiuntivoCommessa(DBData, DBDataTran, val.Chiave, False) = False Then
                    Throw New Exception("er_EliminaValoreAggiuntivoCommessa_" & val.Chiave)
                End If
            Next
            'recupero l'elenco delle rettifiche di costi della commessa
            Dim Listarettifica As ArrayList = Me.RecuperaListaRettificheCommessa(DBData, DBDataTran, CodiceCommessa)

            ' Same rule as above: Nothing aborts the deletion, an empty list deletes nothing.
            If Listarettifica Is Nothing Then
                Throw New Exception("er_RecuperaListaRettificheCommessa_" & CodiceCommessa)
            End If
            'elimino tutte le rettifiche della commessa
            For Each RettificaItem As FunzioniCommessa.RettificaCommessa In Listarettifica
                If Not Me.EliminaRettificaCommessa(DBData, DBDataTran, RettificaItem.Chiave) Then
                    Throw New Exception("er_EliminaRettificaCommessa_" & RettificaItem.Chiave)
                End If
            Next

            Dim strTableDettaglio As String
            Dim dbCMD As Odbc.OdbcCommand
            Dim Rows As Integer

            strTableDettaglio = ""
            dbCMD = Nothing
            ' Assigning Nothing to an Integer sets it to 0.
            Rows = Nothing


            ' These tables are optional. The delete runs only when the table exists, and existence
            ' is checked on the read connection.
            If Me.Utility.DoesTableExists(DBDataRead, "dt_commes_costi", False) Then

                ' DELETE RECORD
                Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                            "dt_commes_costi", _
                            New System.Collections.Specialized.StringCollection From {"COMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                            True)

                ' A negative count means the delete failed. Zero rows is accepted, since an order
                ' need not have cost records.
                If Rows < 0 Then
                    Throw New Exception("er_DELETE dt_commes_costi")
                End If
            End If

            If Me.Utility.DoesTableExists(DBDataRead, "tm_commes_costi", False) Then

                ' DELETE RECORD
                Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                            "tm_commes_costi", _
                            New System.Collections.Specialized.StringCollection From {"COMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                            True)

                If Rows < 0 Then
                    Throw New Exception("er_DELETE tm_commes_costi")
                End If
            End If


            If Me.Utility.DoesTableExists(DBDataRead, "dt_commes_giac", False) Then

                ' DELETE RECORD
                Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                            "dt_commes_giac", _
                            New System.Collections.Specialized.StringCollection From {"COMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                            True)

                If Rows < 0 Then
                    Throw New Exception("er_DELETE dt_commes_giac")
                End If
            End If

            If Me.Utility.DoesTableExists(DBDataRead, "dt_commes_totcost", False) Then

                ' DELETE RECORD
                Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                            "dt_commes_totcost", _
                            New System.Collections.Specialized.StringCollection From {"CODICECOMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                            True)

                If Rows < 0 Then
                    Throw New Exception("er_DELETE dt_commes_totcost")
                End If
            End If


            'Recupera gli allegati associati alla commessa
            Dim ListaAllegati As ArrayList = Me.RecuperaAllegati(DBData, DBDataTran, CodiceCommessa, Nothing, Nothing)
            If ListaAllegati Is Nothing Then
                Throw New Exception("er_RecuperaAllegati_" & CodiceCommessa)
            End If

            'Elimina tutti gli allegati associati alla commessa
            For Each Item As FunzioniCommessa.AllegatoCommessa In ListaAllegati
                ' Each attachment is removed with both connections and transactions, so its
                ' archive data is undone with the rest on rollback.
                If Me.EliminaAllegato(DBData, DBDataTran, DBArch, DBArchTran, CStr(Item.Chiave)) = False Then
                    Throw New Exception("er_EliminaAllegato_" & Item.Chiave)
                End If
            Next

            ' DELETE RECORD
            Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                        "dt_commes_note", _
                        New System.Collections.Specialized.StringCollection From {"COMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                        True)

            If Rows < 0 Then
                Throw New Exception("er_DELETE dt_commes_note " & CodiceCommessa)
            End If

            ' DELETE RECORD
            Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                        "dt_commes_detail", _
                        New System.Collections.Specialized.StringCollection From {"CODICECOMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                        True)

            If Rows < 0 Then
                Throw New Exception("er_DELETE dt_commes_detail " & CodiceCommessa)
            End If

            ' DELETE RECORD
            Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                        "dt_commes_rows", _
                        New System.Collections.Specialized.StringCollection From {"CODICECOMMESSA='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                        True)

            If Rows < 0 Then
                Throw New Exception("er_DELETE dt_commes_rows " & CodiceCommessa)
            End If

            ' DELETE RECORD
            Rows = Me.Utility.DeleteRecord(DBData, DBDataTran, _
                        "dt_commes", _
                        New System.Collections.Specialized.StringCollection From {"CODICE='" & (CodiceCommessa & "").Replace("'", "''") & "'"}, _
                        True)

            ' The header delete must hit exactly one row. Zero rows (the order does not exist) or
            ' several rows both fail the whole deletion.
            If Rows <> 1 Then
                Throw New Exception("er_DELETE dt_commes " & CodiceCommessa)
            End If

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Verifica che la matricola associata al veicolo sia univoca, ovvero che
    ''' non sia inserita in altri articoli o veicoli
    ''' </summary>
    ''' <param name="Codice">Codice della commessa da testare</param>
    ''' <param name="Matricola">Matricola da assegnare</param>
    ''' <param name="IsTestata">TRUE se il codice passato corrisponde al codice
    ''' di una testata (serve per fare ulteriore controllo)</param>
    ''' <returns>TRUE se la verifica è andata bene, FALSE se la matricola è già
    ''' inserita altrove</returns>
    ''' ----------------------------------------------------------------------------
    Public Function ControllaMatricolaUnivoca(ByVal Codice As String, ByVal Matricola As String, ByVal IsTestata As Boolean) As Boolean
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim myCMD As Odbc.OdbcCommand
            Dim strSQL As String

            'Controlla che la matricola non sia già presente nella tabella di testata
            strSQL = "SELECT MATRICOLA FROM dt_commes WHERE MATRICOLA = ?"
            ' For a header, its own code is excluded, so re-saving an order with its current
            ' serial number does not count as a duplicate. With an empty code every match counts.
            If IsTestata AndAlso (Codice & "") <> "" Then
                strSQL &= " AND CODICE <> ?"
            End If
            myCMD = New Odbc.OdbcCommand(strSQL, DBData)
            ' ODBC parameters are positional ("?"). The order of AddWithValue calls must follow
            ' the placeholders, and the names are not used for binding.
            myCMD.Parameters.AddWithValue("@MATRICOLA", Matricola & "")
            If IsTestata AndAlso (Codice & "") <> "" Then
                myCMD.Parameters.AddWithValue("@CODICE", Codice)
            End If
            ' Any match in the header table ends the check with False. A query error also returns
            ' False, so False does not tell a duplicate from a failure.
            If myCMD.ExecuteScalar > 0 Then Return False

            'Controlla che la matricola non sia già presente nella tabella di dettaglio
            strSQL = "SELECT MATRICOLA FROM dt_commes_detail WHERE MATRICOLA = ?"
            ' Here a non-header Codice is taken as the detail row CHIAVE, and that row is excluded
            ' from its own check.
            If IsTestata = False AndAlso (Codice & "") <> "" Then
                strSQL &= " AND CHIAVE <> ?"
            End If
            myCMD = New Odbc.OdbcCommand(strSQL, DBData)
            myCMD.Parameters.AddWithValue("@MATRICOLA", Matricola & "")
            If IsTestata = False AndAlso (Codice & "") <> "" Then
                myCMD.Parameters.AddWithValue("@CHIAVE", Codice)
            End If
            ' The detail table is always checked, even for a header, so a serial number used on
            ' any detail row also blocks a header.
            If myCMD.ExecuteScalar > 0 Then Return False

            DBData.Close()

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Funzione per il recupero delle note associate alla commessa
    ''' </summary>
    ''' <param name="ChiaveCommessa">Codice della commessa</param>
    ''' <param name="ModalitaRestituzione">Modalità di conversione delle note.
    ''' DataGrid: Tutte le note selezionate vengono portate in un singolo datagrid
    ''' Html: Le note vengono unite in un unico blocco di testo (html). 
    ''' Lo stile applicato è lo stile di default di testo</param>
    ''' <returns>
    ''' Restituisce La collezione di Note archiviate nel database. 
    ''' </returns>
    ''' <remarks>
    ''' Nel caso sia stato passato un datagrid, la collezione conterrà, oltre ai campi della nota, 
    ''' anche un campo dataview 'NOMECAMPO_DV' (se presente) 
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Function RecuperaNoteCommessa(ByVal ChiaveCommessa As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        ' Opens and closes its own connection. It returns Nothing on any failure, so callers must
        ' not treat Nothing as "no notes".
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Reads without a transaction.
            Dim NoteCommessa As ArrayList = Me.RecuperaNoteCommessa(DBData, Nothing, ChiaveCommessa, ModalitaRestituzione)

            DBData.Close()

            Return NoteCommessa

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Funzione per il recupero delle note associate alla commessa
    ''' </summary>
    ''' <param name="DBdata">Connessione alla tabella di gestione</param>
    ''' <param name="ChiaveCommessa">Codice della commessa da cui leggere le note</param>
    ''' <param name="ModalitaRestituzione">Modalità di conversione delle note.
    ''' DataGrid: Tutte le note selezionate vengono portate in un singolo datagrid
    ''' Html: Le note vengono unite in un unico blocco di testo (html). 
    ''' Lo stile applicato è lo stile di default di testo</param>
    ''' <returns>
    ''' Restituisce La collezione di Note archiviate nel database. 
    ''' </returns>
    ''' <remarks>
    ''' Nel caso sia stato passato un datagrid, la collezione conterrà, oltre ai campi della nota, 
    ''' anche un campo dataview 'NOMECAMPO_DV' (se presente) 
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Function RecuperaNoteCommessa(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveCommessa As String, _
                                   Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        Try

            ' Same read as the overload below, with no transaction.
            Return Me.RecuperaNoteCommessa(DBdata, Nothing, ChiaveCommessa, ModalitaRestituzione)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' funzione per il recupero delle note associate alla commessa
    ''' </summary>
    ''' <param name="DBdata">Connessione alla tabella di gestione</param>
    ''' <param name="DBdataTran">Transazione su cui leggere.
    ''' Se NOTHING la lettura avviene senza transazione</param>
    ''' <param name="ChiaveCommessa">Codice della commessa da cui leggere le note</param>
    ''' <param name="ModalitaRestituzione">Modalità di conversione delle note.
    ''' DataGrid: Tutte le note selezionate vengono portate in un singolo datagrid
    ''' Html: Le note vengono unite in un unico blocco di testo (html). 
    ''' Lo stile applicato è lo stile di default di testo</param>
    ''' <returns>
    ''' Restituisce La collezione di Note archiviate nel database. 
    ''' </returns>
    ''' <remarks>
    ''' Nel caso sia stato passato un datagrid, la collezione conterrà, oltre ai campi della nota, 
    ''' anche un campo dataview 'NOMECAMPO_DV' (se presente) 
    ''' </remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Function RecuperaNoteCommessa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCommessa As String, _
                                   Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim myComm As New FunzioniCommenti(Login)
            'Definisco il filtro
            Dim kFiltro As New Specialized.StringCollection
            ' The note filter doubles single quotes in the key, like the deletes above.
            kFiltro.Add("COMMESSA='" & (ChiaveCommessa & "").Replace("'", "''") & "' ")

            ' Only these columns are projected for the notes.
            Dim RowsProject As New System.Collections.Specialized.StringCollection
            RowsProject.Add("COMMESSA")
            RowsProject.Add("NOTA")
            RowsProject.Add("UTENTECREAZIONE")
            RowsProject.Add("DATACREAZIONE")

            Dim NoteCommessa As ArrayList = Nothing
            ' The overload is chosen by whether a transaction is given. When it is, notes written
            ' but not yet committed in that transaction are visible too.
            If DBdataTran Is Nothing Then
                NoteCommessa = myComm.PrelevaNote(DBdata, "dt_commes_note", ModalitaRestituzione, kFiltro, RowsProject, True, "", "")
            Else
                NoteCommessa = myComm.PrelevaNote(DBdata, DBdataTran, "dt_commes_note", ModalitaRestituzione, kFiltro, RowsProject, True, "", "")
            End If

            Return NoteCommessa

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Funzione per il recupero delle note associate alla commessa
    ''' </summary>
    ''' <param name="ChiaveNota">chiave di recupero della nota</param>
    ''' <param name="ModalitaRestituzione">Modalità di conversione delle note.
    ''' DataGrid: Tutte le note selezionate vengono portate in un singolo datagrid
    ''' Html: le note vengono unite in un unico blocco di testo (Html) lo stile di visualizzazione è 
    ''' lo stile di default del controllo TEXT</param>
    ''' <returns><para>
    ''' Struttura condivisa con la funzione. Il formato delle note dipenderà dalla modalità di restituzione impostata 
    ''' </para>
    ''' </returns>
    ''' <remarks>
    ''' Nel caso sia stato passato un datagrid, la collezione conterrà, oltre ai campi della nota, 
    ''' anche un campo dataview 'NOMECAMPO_DV' (se presente) 
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Function RecuperaNotaCommessa(ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBData As New Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Reads without a transaction. Returns Nothing on failure.
            Dim NotaCommessa As FunzioniCommenti.Nota = Me.RecuperaNotaCommessa(DBData, Nothing, ChiaveNota, ModalitaRestituzione)

            DBData.Close()

            Return NotaCommessa

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()

        End Try
    End Function

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Funzione per il prelievo della nota associata alla commessa specificata da 'ChiaveNota'
    ''' </summary>
    ''' <param name="DBdata">Connessione alla tabella di gestione</param>
    ''' <param name="ChiaveNota">chiave di recupero della nota</param>
    ''' <param name="ModalitaRestituzione">Formato di restituzione della nota (DataGrid o Html).
    ''' Nel caso di Html vengono restituite come un unico testo, nel caso di datagrid ciascuna nota 
    ''' è una singola riga del datagrid</param>
    ''' <returns>
    ''' Struttura condivisa con la funzione. Il formato delle note dipenderà dalla modalità di restituzione impostata
    ''' </returns>
    ''' <remarks>
    ''' Nel caso sia stato passato un datagrid, la collezione conterrà, oltre ai campi della nota, 
    ''' anche un campo dataview 'NOMECAMPO_DV' (se presente) 
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public Function RecuperaNotaCommessa(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Return Me.RecuperaNotaCommessa(DBdata, Nothing, ChiaveNota, ModalitaRestituzione)

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


End Class
