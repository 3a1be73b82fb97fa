' Runs ODBC operations on the company database named by Login.DBAziendaString: recomputing
' attended course hours, counting courses with no provider, and reading, locking, inserting,
' editing, cancelling, restoring, deleting and delete-checking training bodies in
' an_hr_corsi_enti. Most operations come as a pair of overloads. The outer one opens its own
' connection, usually starts a transaction, calls the overload that takes connection and
' transaction, commits on success, rolls back on failure and closes the connection in Finally. The
' inner one runs its SQL on the caller's connection and transaction, so several steps can share
' one transaction. Every method catches its own exceptions, logs them with Utility.LogRecord and
' Login.Utente, and returns a failure value (False, -1, Nothing or stResult.err) instead of
' throwing.
Imports System.Data.Common

Partial Public Class FunzioniHR

#Region "DFA"

    ''' <summary>
    ''' Sets TOTOREEFFETTIVE on course rows to the sum of FINE-INIZIO over their schedule rows
    ''' marked PRESENTE = 1. COALESCE turns "no attended rows" into 0 rather than NULL. For example,
    ''' with numeric schedule rows (INIZIO 9, FINE 12, PRESENTE 1) and (14, 16, PRESENTE 0), the
    ''' total is 3. It runs only on the caller's connection and transaction and never commits.
    ''' </summary>
    Public Function AggiornaOreEffettiveCorso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Optional ChiaveCorso As Integer = Nothing) As Boolean
        Try
            Dim SQLString As String = "UPDATE dt_hr_dip_corsi SET"
            ' The subquery is correlated through dt_hr_dip_corsi.CHIAVE, so when no key is given
            ' each course row still gets its own sum rather than a shared one.
            SQLString &= " TOTOREEFFETTIVE = COALESCE((SELECT SUM(FINE-INIZIO) FROM dt_hr_dip_corsi_sched WHERE CHIAVECORSO = dt_hr_dip_corsi.CHIAVE AND PRESENTE = " _
                & 1 & "), 0)"
            ' Nothing for an Integer is 0, so this test means "key is non-zero". With the default
            ' or an explicit 0 there is no WHERE clause, and every row of dt_hr_dip_corsi is
            ' recalculated.
            If ChiaveCorso <> Nothing Then SQLString &= " WHERE CHIAVE=" & ChiaveCorso

            ' The transaction goes to the command because an ODBC command on a connection with a
            ' pending transaction must be enlisted in it.
            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim RecordsAffected As Integer = DBCommand.ExecuteNonQuery()

            ' Only a negative count is treated as failure. An update that matches zero rows, for
            ' example an unknown key, still returns True.
            If RecordsAffected < 0 Then Throw New Exception("er_AggiornaOreEffettiveCorso" _
                    & If(ChiaveCorso <> Nothing, "_" & ChiaveCorso, ""))

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Self-contained wrapper that opens a connection and transaction just for the count. It
    ''' returns -1 on any failure, so callers must tell failure apart from a real count of 0.
    ''' </summary>
    Public Function ContaCorsiSenzaOfferta() As Integer

        Dim DBData As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Creo la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            'Effettuo la query
            Dim Conteggio As Integer = ContaCorsiSenzaOfferta(DBData, DBDataTran)

            ' The inner overload reports its own failure as -1; turning that into an exception
            ' sends it through the rollback and logging path below.
            If Conteggio < 0 Then Throw New Exception("er_ContaCorsiSenzaOfferta")

            ' The transaction only wraps a read, so the commit changes nothing. It just ends the
            ' transaction before the connection is closed.
            DBDataTran.Commit()

            DBData.Close()

            Return Conteggio
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)

            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Counts course rows for the current company, or shared rows with empty or NULL DITTA, that
    ''' have no provider (ENTEEROGATORE = 0), an empty delivery mode and an empty funding mode.
    ''' COUNT on CHIAVEANAGRAFICA skips rows where that column is NULL.
    ''' </summary>
    Public Function ContaCorsiSenzaOfferta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction) As Integer
        Try
            Dim SQLString As String = "SELECT COUNT(CHIAVEANAGRAFICA) FROM dt_hr_dip_corsi"
            SQLString &= " WHERE (DITTA Is NULL Or DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQLString &= " AND ENTEEROGATORE = 0 AND MODEROGAZIONE = ''" _
                & " AND MODFINANZIAMENTO = ''"

            ' Accepts a Nothing transaction and then builds the command without one, so this
            ' overload can also be called on a bare open connection.
            Dim DBCommand As Odbc.OdbcCommand = If(DBdataTran Is Nothing, New Odbc.OdbcCommand(SQLString, DBdata), New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran))
            Dim Conteggio As Integer
            ' The scalar is converted through CStr and TryParse, so a result that is not an
            ' integer becomes an exception and the method returns -1.
            If Not Integer.TryParse(CStr(DBCommand.ExecuteScalar()), Conteggio) Then _
                Throw New Exception("er_ContaCorsiSenzaOfferta")

            Return Conteggio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Enti"

    ''' <summary>
    ''' Copies the columns of the enumerator's current row into an EnteErogatore. The caller must
    ''' already have called MoveNext, or Current is not valid. Current("...") is resolved by late
    ''' binding on the non-generic IEnumerator. A missing column or a failed conversion lands in the
    ''' Catch, which returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaEnteErogatore(ByVal RigheDati As IEnumerator) As EnteErogatore
        Try

            Dim Ente As EnteErogatore

            With Ente

                ' Lock and audit columns (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE,
                ' PWPROGRAMMA) and state fields come first; the body's own data fields follow.
                .Inuse = RigheDati.Current("INUSE")
                .UserInuse = RigheDati.Current("USERINUSE")
                .PrgInuse = RigheDati.Current("PRGINUSE")
                .PWData = RigheDati.Current("PWDATA")
                .PWUtente = RigheDati.Current("PWUTENTE")
                .PWProgramma = RigheDati.Current("PWPROGRAMMA")
                .Stato = RigheDati.Current("STATO")
                .Ditta = RigheDati.Current("DITTA")

                .Chiave = RigheDati.Current("CHIAVE")
                .RagioneSociale = RigheDati.Current("RAGIONESOCIALE")
                .PartitaIVA = RigheDati.Current("PARTITAIVA")
                .Nome = RigheDati.Current("NOME")
                .Cognome = RigheDati.Current("COGNOME")
                .Telefono = RigheDati.Current("TELEFONO")
                .Mail = RigheDati.Current("MAIL")
                .Note = RigheDati.Current("NOTE")

            End With

            Return Ente

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection but no transaction, then delegates with a Nothing transaction. Any
    ''' failure, including a failed open, returns Nothing.
    ''' </summary>
    Public Function RecuperaEnteErogatore(ByVal Chiave As Integer) As EnteErogatore
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As Odbc.OdbcTransaction = Nothing

            Dim CorsoAziendale As EnteErogatore = Me.RecuperaEnteErogatore(DBData, DBDataTran, Chiave)

            DBData.Close()
            Return CorsoAziendale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction; it forwards
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaEnteErogatore(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As EnteErogatore
        Try

            Return Me.RecuperaEnteErogatore(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one body by key, limited to the current company or shared rows. If no row matches, the
    ''' loop never runs, and the caller gets the empty EnteErogatore created by New rather than
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaEnteErogatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As EnteErogatore
        Try
            Dim SQLString As String = "SELECT * FROM an_hr_corsi_enti WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)

            ' Utility.GetIEnumerator signals failure with Nothing, and the SQL text is added to
            ' the logged message.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLString)

            Dim Ente As New EnteErogatore

            ' If several rows matched, the last one read wins. A row that
            ' RiempiStrutturaEnteErogatore fails on replaces Ente with Nothing.
            While RigheDati.MoveNext
                Ente = RiempiStrutturaEnteErogatore(RigheDati)
            End While

            Return Ente

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the lock on one body in its own transaction and commits it only if the inner overload
    ''' succeeds; otherwise the transaction is rolled back and False is returned.
    ''' </summary>
    Public Function BloccaRecordEnteFormazione(ByVal ChiaveEnte As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim BuonFine As Boolean = Me.BloccaRecordEnteFormazione(DBData, DBDataTran, ChiaveEnte)

            If Not BuonFine Then Throw New Exception("er_BloccaRecordEnteFormazione_" & ChiaveEnte)

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function BloccaRecordEnteFormazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveEnte As Integer) As Boolean
        Try
            ' The condition "CHIAVE=n" is passed both to the lock check and to the lock call, so
            ' both address the same row of an_hr_corsi_enti.
            Dim KeySent As New Specialized.StringCollection
            KeySent.Add("CHIAVE=" & ChiaveEnte)

            Dim IsLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, KeySent, "an_hr_corsi_enti", True)

            ' When the record already shows as locked by this session, no new lock is taken and the
            ' method still returns True; a lock of another session is a failure.
            If Not IsLock.isLock Then
                ' Called only when the check found no lock. A False result from
                ' Utility.DBRecordLock makes the method return False.
                Dim BuonFine As Boolean = Utility.DBRecordLock(DBdata, DBdataTran, "an_hr_corsi_enti", KeySent, True, "SessionID", "GestioneEntiFormazione", True)

                If Not BuonFine Then Throw New Exception("er_BloccaRecord")
            ElseIf IsLock.UserCode <> Login.SessionID Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases locks on an_hr_corsi_enti in a dedicated transaction. SbloccaInteroLogin and the
    ''' optional SessionID are passed on unchanged; Utility.UnLockDBRecord's handling of them sets
    ''' which locks are released.
    ''' </summary>
    Public Function SbloccaRecordEnteFormazione(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean

        Dim DBData As New Odbc.OdbcConnection

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim BuonFine As Boolean = Me.SbloccaRecordEnteFormazione(DBData, DBDataTran, SbloccaInteroLogin, SessionID)

            If Not BuonFine Then Throw New Exception("er_SbloccaRecordEntiFormazione")

            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Unlike locking, unlocking takes no record key: only the table name, the flag and the session
    ''' go to Utility.UnLockDBRecord.
    ''' </summary>
    Public Function SbloccaRecordEnteFormazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean

        Try
            Dim BuonFine As Boolean = Utility.UnLockDBRecord(DBdata, DBdataTran, "an_hr_corsi_enti", SbloccaInteroLogin, SessionID, True)

            ' The logged message ends with the SessionID argument, so it ends in an empty suffix
            ' when no session was passed.
            If Not BuonFine Then Throw New Exception("er_Unlock_an_hr_corsi_enti_" & SessionID)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one body in its own transaction. Callers get only success or failure back, not the
    ''' key the new row received.
    ''' </summary>
    Public Function InserisciEnteFormazione( _
                                                    ByVal RagioneSociale As String, _
                                                    ByVal PartitaIva As String, _
                                                    ByVal Nome As String, _
                                                    ByVal Cognome As String, _
                                                    ByVal Telefono As String, _
                                                    ByVal Mail As String, _
                                                    ByVal Note As String _
                                                ) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim BuonFine As Boolean
            BuonFine = Me.InserisciEnteFormazione( _
                                                DBData, DBDataTran, _
                                                RagioneSociale, _
                                                PartitaIva, _
                                                Nome, _
                                                Cognome, _
                                                Telefono, _
                                                Mail, _
                                                Note _
                                            )
            If Not BuonFine Then Throw New Exception("er_InserisciEnteFormazione")

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a single INSERT. It stamps the lock and audit columns from Login (INUSE 0, USERINUSE
    ''' the session, PWDATA the server's CURRENT_TIMESTAMP, PWUTENTE the user, PWPROGRAMMA the
    ''' application) and sets DITTA to the current company. STATO starts as '', the same value
    ''' RipristinaEnteFormazione writes back.
    ''' </summary>
    Public Function InserisciEnteFormazione( _
                                            ByRef DBData As Odbc.OdbcConnection, _
                                            ByRef DBDataTran As Odbc.OdbcTransaction, _
                                            ByVal RagioneSociale As String, _
                                            ByVal PartitaIva As String, _
                                            ByVal Nome As String, _
                                            ByVal Cognome As String, _
                                            ByVal Telefono As String, _
                                            ByVal Mail As String, _
                                            ByVal Note As String _
                                        ) As Boolean
        Try
            Dim SQLString As String = "INSERT INTO an_hr_corsi_enti (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, RAGIONESOCIALE, PARTITAIVA, NOME, COGNOME, TELEFONO, MAIL, NOTE) VALUES "
            SQLString += " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed inside the same statement as the highest existing CHIAVE plus
            ' one, across all companies, or 1 when the table is empty. For example, existing keys
            ' 1, 2 and 5 give 6.
            SQLString += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_corsi_enti AS NEWK),"
            ' Each text argument is handled the same way: Nothing becomes "", then it is trimmed
            ' and passed through Utility.ValidateString with FullMatch before being placed between
            ' quotes.
            SQLString += " '" & Utility.ValidateString(If(RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " '" & Utility.ValidateString(If(PartitaIva, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " '" & Utility.ValidateString(If(Nome, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " '" & Utility.ValidateString(If(Cognome, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " '" & Utility.ValidateString(If(Telefono, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " '" & Utility.ValidateString(If(Mail, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " '" & Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "'"
            SQLString += ");"

            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)

            Dim RecordsAffected As Integer = DBCommand.ExecuteNonQuery()

            ' Any count other than exactly one inserted row is treated as failure, so the outer
            ' overload rolls back.
            If RecordsAffected <> 1 Then Throw New Exception("er_InserisciEnteFormazione")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all seven data fields of one body, with the same Nothing-to-"", trim and
    ''' ValidateString handling as the insert. Lock, audit, STATO and DITTA columns are left alone,
    ''' and there is no company filter. It has no self-contained overload, so the caller owns the
    ''' connection and transaction.
    ''' </summary>
    Public Function ModificaEnteFormazione( _
                                        ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal Chiave As Integer, _
                                        ByVal RagioneSociale As String, _
                                        ByVal PartitaIva As String, _
                                        ByVal Nome As String, _
                                        ByVal Cognome As String, _
                                        ByVal Telefono As String, _
                                        ByVal Mail As String, _
                                        ByVal Note As String _
                                    ) As Boolean
        Try
            Dim SQLString As String
            SQLString = "UPDATE an_hr_corsi_enti SET "
            SQLString += " RAGIONESOCIALE = '" & Utility.ValidateString(If(RagioneSociale, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " PARTITAIVA = '" & Utility.ValidateString(If(PartitaIva, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " NOME = '" & Utility.ValidateString(If(Nome, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " COGNOME = '" & Utility.ValidateString(If(Cognome, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " TELEFONO = '" & Utility.ValidateString(If(Telefono, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " MAIL = '" & Utility.ValidateString(If(Mail, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "',"
            SQLString += " NOTE = '" & Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.FullMatch) & "'"
            SQLString += " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)

            Dim RecordsAffected As Integer = DBCommand.ExecuteNonQuery()

            ' Exactly one row must change. An unknown key gives 0 rows, and the method returns
            ' False.
            If RecordsAffected <> 1 Then Throw New Exception("er_ModificaEnteFormazione_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Cancels a body in its own transaction. The row is kept and only its STATO is marked, so
    ''' RipristinaEnteFormazione can undo it.
    ''' </summary>
    Public Function AnnullaEnteFormazione(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim BuonFine As Boolean
            BuonFine = Me.AnnullaEnteFormazione( _
                                                DBData, DBDataTran, _
                                                Chiave _
                                            )
            If Not BuonFine Then Throw New Exception("er_AnnullaEnteFormazione_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function AnnullaEnteFormazione( _
                                    ByRef DBData As Odbc.OdbcConnection, _
                                    ByRef DBDataTran As Odbc.OdbcTransaction, _
                                    ByVal Chiave As Integer _
                                ) As Boolean
        Try
            Dim KeySent As New Specialized.StringCollection
            KeySent.Add("CHIAVE=" & Chiave)


            ' Utility.SetFlag writes "A" into STATO for the row matching the key and must report
            ' exactly one row, so a missing key fails the call.
            If Utility.SetFlag(DBData, DBDataTran, _
                                "an_hr_corsi_enti", _
                                "A", _
                                "STATO", _
                                KeySent) <> 1 _
                                           Then Throw New Exception("er_AnnullaEnteFormazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RipristinaEnteFormazione(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim BuonFine As Boolean
            BuonFine = Me.RipristinaEnteFormazione( _
                                                DBData, DBDataTran, _
                                                Chiave _
                                            )
            If Not BuonFine Then Throw New Exception("er_RipristinaEnteFormazione_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the cancel: the same SetFlag call writes '' back into STATO, the value a freshly
    ''' inserted body has.
    ''' </summary>
    Public Function RipristinaEnteFormazione( _
                                                ByRef DBData As Odbc.OdbcConnection, _
                                                ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                ByVal Chiave As Integer _
                                            ) As Boolean
        Try
            Dim KeySent As New Specialized.StringCollection
            KeySent.Add("CHIAVE=" & Chiave)


            ' As in the cancel, any count other than one row is a failure.
            If Utility.SetFlag(DBData, DBDataTran, _
                                "an_hr_corsi_enti", _
                                "", _
                                "STATO", _
                                KeySent) <> 1 _
                                            Then Throw New Exception("er_RipristinaEnteFormazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Physically deletes a body in its own transaction. It does not call
    ''' EnteFormazioneEliminabile, so any usage check must be done by the caller first.
    ''' </summary>
    Public Function EliminaEnteFormazione(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            Dim BuonFine As Boolean
            BuonFine = Me.EliminaEnteFormazione( _
                                                DBData, DBDataTran, _
                                                Chiave _
                                            )
            If Not BuonFine Then Throw New Exception("er_EliminaEnteFormazione_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function EliminaEnteFormazione( _
                                        ByRef DBData As Odbc.OdbcConnection, _
                                        ByRef DBDataTran As Odbc.OdbcTransaction, _
                                        ByVal Chiave As Integer _
                                    ) As Boolean
        Try

            Dim KeySent As New Specialized.StringCollection
            ' This key condition has spaces around "=", unlike the "CHIAVE=n" form used by the
            ' lock and flag calls.
            KeySent.Add("CHIAVE = " & Chiave)

            ' Only a count above one is treated as failure. Deleting zero rows, for example an
            ' unknown key, still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, _
                                    "an_hr_corsi_enti", _
                                    KeySent _
                                    , True _
                                   ) > 1 Then Throw New Exception("er_EliminaEnteFormazione_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the delete check in its own transaction. The function name doubles as the result
    ''' variable. ko is a normal answer and is committed and returned; only err leads to rollback.
    ''' </summary>
    Public Function EnteFormazioneEliminabile(ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            EnteFormazioneEliminabile = EnteFormazioneEliminabile(DBData, DBDataTran, Chiave)
            If EnteFormazioneEliminabile = TelnoVan.TelnoVan.stResult.err Then _
                Throw New Exception("er_EnteFormazioneEliminabile_" & Chiave)

            DBDataTran.Commit()

            DBData.Close()

            Return EnteFormazioneEliminabile

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            Return TelnoVan.TelnoVan.stResult.err
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Answers whether a body can be deleted. It returns ok when no employee course row
    ''' (dt_hr_dip_corsi) and no course catalogue row (an_hr_corsi) of the current company, or
    ''' shared, points to it through ENTEEROGATORE, ko when any does, and err on failure. For
    ''' example, 0 employee rows and 2 catalogue rows give ko.
    ''' </summary>
    Public Function EnteFormazioneEliminabile(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As TelnoVan.TelnoVan.stResult
        Try

            ' Keys of zero or below are rejected before any query, so the result is err rather
            ' than ok.
            If Chiave <= 0 Then Throw New Exception("er_ChiaveCorsoInput")

            Dim ChiaviCorsiConvocazioni As New List(Of Integer)

            Me.RecuperaListaChiaviCorsiDaCorsoIniziale(DBData, DBDataTran, ChiaviCorsiConvocazioni, Chiave)

            Dim SQLString As String

            SQLString = "SELECT COUNT(*) FROM dt_hr_dip_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            SQLString &= " AND ENTEEROGATORE = " & Chiave

            Dim DBCommand As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)

            ' CInt on the COUNT result. A NULL or non-numeric scalar throws, and the method
            ' returns err.
            Dim CountVar As Integer = CInt(DBCommand.ExecuteScalar)

            ' The catalogue table is queried only when no employee course row refers to the body,
            ' so one count above zero is enough to answer ko.
            If CountVar = 0 Then
                SQLString = "SELECT COUNT(*) FROM an_hr_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
                SQLString &= " AND ENTEEROGATORE = " & Chiave

                DBCommand = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)

                CountVar = CInt(DBCommand.ExecuteScalar)

                If CountVar = 0 Then
                    Return TelnoVan.TelnoVan.stResult.ok
                Else
                    Return TelnoVan.TelnoVan.stResult.ko
                End If
            Else
                Return TelnoVan.TelnoVan.stResult.ko
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.err
        End Try

    End Function

#End Region

End Class
