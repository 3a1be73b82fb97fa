' Maintains the detail rows (st_sitgiadt_rows) and the per-location rows (st_sitgiadt_ubi) of a
' stock-on-date situation over ODBC. It adds quantities to existing rows, deletes rows one at a
' time or by situation, and reads, inserts and increments location rows. Most public operations
' come in pairs. One variant opens its own connection from Login.DBAziendaString, starts a
' transaction, delegates, and then commits or rolls back. The other takes the caller's connection
' and transaction and leaves commit and rollback to that caller. Failures are caught, logged with
' Utility.LogRecord under Login.Utente and reported through the return value (-1, False or
' Nothing) instead of being rethrown, so callers must test results to decide whether to roll back.
Imports System.Data.Odbc

Partial Public Class FunzioniMagazzino

#Region "Elaborazione Situazione Giacenze In Data"
    ''' <summary>
    ''' Aggiunge la quantità alla riga esistente dell'elaborazione situazione giacenze in data
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="kSituazione"></param>
    ''' <param name="CodiceProdotto"></param>
    ''' <param name="CodiceMagazzino"></param>
    ''' <param name="ChiaveLotto"></param>
    ''' <param name="ChiaveTestataLotto"></param>
    ''' <param name="Quantita"></param>
    ''' <returns>ritorna la chiave della riga aggiornata, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function AggiungiRigaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kSituazione As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal) As Integer
        ' Only increments a row that already exists. The lookup matches situation, product,
        ' warehouse, lot and lot header, and if no row is found the method returns -1 instead of
        ' inserting one. It never rolls back: the caller that owns DBdataTran decides that from
        ' the -1.
        Try
            Dim kRiga As Integer = 0
            ' Product and warehouse codes go in as positional ODBC placeholders, so the two
            ' AddWithValue calls must stay in the same order as the question marks. The integer
            ' keys are concatenated directly into the text.
            Dim SQLString As String = "SELECT CHIAVE FROM st_sitgiadt_rows WHERE CHIAVESITUAZIONE=" & kSituazione & " AND CODICEPRODOTTO=? AND CODICEMAGAZZINO=? AND CHIAVELOTTO=" & ChiaveLotto & " AND CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            Dim DBcmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' Appending an empty string turns a Nothing code into an empty string value, so the
            ' parameter is never bound as null.
            DBcmd.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            DBcmd.Parameters.AddWithValue("CODICEMAGAZZINO", CodiceMagazzino & "")
            ' ExecuteScalar yields Nothing when no row matches. Concatenating with an empty string
            ' turns that into "", which leaves kRiga at 0 and sends control to the failure branch
            ' below.
            Dim StrKey As String = DBcmd.ExecuteScalar & ""
            If StrKey <> "" Then kRiga = Integer.Parse(StrKey)
            If kRiga <> 0 Then
                ' The quantity is rounded to six decimals, and a comma decimal separator from the
                ' current culture becomes a dot so the SQL literal parses. For example, 2.1234567
                ' becomes 2.123457, prints as "2,123457" under a comma culture and is sent as
                ' "2.123457". A negative quantity produces QUANTITA + -n, which lowers the stored
                ' value.
                SQLString = "UPDATE st_sitgiadt_rows SET QUANTITA = QUANTITA + " & Math.Round(Quantita, 6).ToString.Replace(",", ".") & " WHERE CHIAVE=" & kRiga
                DBcmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
                Dim nRec As Integer = DBcmd.ExecuteNonQuery()
                ' The update targets a single key, so any count other than one affected row is
                ' treated as failure.
                If nRec <> 1 Then Throw New Exception("er_InserisciRigaSituazioneGiacenzeInData")
            Else
                Throw New Exception("er_AggiungiRigaElaborazioneSituazioneGiacenzeInData")
            End If
            Return kRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

#Region "Espansioni"
    ''' <summary>
    ''' Elimina una riga  di espansione di un  elaborazione situazione giacenze in data
    ''' </summary>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns>Valore di ritorno: True: Cancellazione OK - False : cancellazione non riuscite</returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaElaborazioneSituazioneGiacenzeInData(ByVal ChiaveRiga As Integer) As Boolean
        ' This self-contained variant owns its connection and transaction. The delete is committed
        ' here on success and rolled back on any failure, including a False from the transactional
        ' overload.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' A False from the overload is turned into an exception so that the Catch below
            ' performs the rollback.
            If EliminaRigaElaborazioneSituazioneGiacenzeInData(DBData, DBDataTran, ChiaveRiga) = False Then Throw New Exception("er_EliminaRigaElaborazioneSituazioneGiacenzeInData")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran stays Nothing when opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on every failure path; on success it was already closed inside
            ' the Try.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina la riga di un elaborazione a partire dalla chiave della riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveRiga"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaElaborazioneSituazioneGiacenzeInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim StrSQLKey As New Collections.Specialized.StringCollection
            ' The key is passed to Utility.DeleteRecord as a ready-made condition. Exactly one
            ' deleted row counts as success, so a key that no longer exists returns False.
            StrSQLKey.Add("CHIAVE=" & ChiaveRiga)
            Dim rVal As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "st_sitgiadt_rows", StrSQLKey, True)
            If rVal <> 1 Then Throw New Exception("er_EliminaRigaSituazioneGiacenzeInData")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina le righe di un elaborazione della situazione giacenze in data da cancellare a partire dalla chiave elaborazione
    ''' </summary>
    ''' <param name="ChiaveSituazione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione(ByVal ChiaveSituazione As Integer, ByVal FiltraCodProd As String) As Boolean
        ' Uses the same open, delegate, commit-or-rollback pattern as the single-row delete.
        ' Because the transactional overload removes both detail and location rows, a failure in
        ' either part undoes both.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione(DBData, DBDataTran, ChiaveSituazione, FiltraCodProd) = False Then Throw New Exception("er_EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina le righe di un elaborazione della situazione giacenze in data da cancellare a partire dalla chiave elaborazione
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="ChiaveSituazione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSituazione As Integer, ByVal FiltraCodProd As String) As Boolean
        Try
            Dim StrSQLStruttureMgn = New Collections.Specialized.StringCollection
            StrSQLStruttureMgn.Add("CHIAVESITUAZIONE=" & ChiaveSituazione)
            ' A blank or all-space FiltraCodProd deletes every detail row of the situation;
            ' otherwise only that product's rows are deleted. Single quotes are doubled so the
            ' code stays one SQL string literal. A Nothing filter makes Trim throw, which lands in
            ' the Catch and returns False.
            If FiltraCodProd.Trim <> "" Then StrSQLStruttureMgn.Add("CODICEPRODOTTO='" & FiltraCodProd.Replace("'", "''") & "'")
            Dim nRec As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "st_sitgiadt_rows", StrSQLStruttureMgn, True)
            ' Zero deleted rows is acceptable here, since a situation or product may have no
            ' detail rows. Only a negative result from Utility.DeleteRecord counts as failure.
            If nRec < 0 Then Throw New Exception("er_EliminaRigheElaborazioneSituazioneGiacenzeInDataDaChiaveElaborazione")
            ' Location rows for the same situation and product filter are removed inside the same
            ' transaction, so detail and location rows stay consistent when the caller commits.
            If EliminaRigheUbiElabSituazGiacenzeInData(DBdata, DBdataTran, ChiaveSituazione, FiltraCodProd) = False Then Throw New Exception("er_EliminaRigheUbiElabSituazGiacenzeInData_" & ChiaveSituazione)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the DataRow the enumerator currently points at into a new structure, so the caller must
    ''' have called MoveNext successfully first. Fields are read by column name through late
    ''' binding. A DBNull or unconvertible value throws, and the method then logs and returns
    ''' Nothing rather than a partly filled structure. CHIAVETESTATALOTTO is not copied.
    ''' </summary>
    Private Function RiempiStrutturaRigaUbiElabSituazGiacenzeInData(ByVal RigheDati As IEnumerator) As RigaUbiElabSituazGiacenzeInData
        Try
            Dim ElementoSelezionato As New RigaUbiElabSituazGiacenzeInData
            With ElementoSelezionato
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveRiga = RigheDati.Current("CHIAVERIGA")
                .ChiaveSituazione = RigheDati.Current("CHIAVESITUAZIONE")
                .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
                .CodiceMagazzino = RigheDati.Current("CODICEMAGAZZINO")
                .CodiceUbicazione = RigheDati.Current("CODICEUBICAZIONE")
                .ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
                ' FITTIZIO is stored as text. The insert writes "true" or "false", which
                ' Boolean.Parse accepts because it ignores case.
                .Fittizio = Boolean.Parse(RigheDati.Current("FITTIZIO"))
                .TipoLotto = RigheDati.Current("TIPOLOTTO")
                .CodiceLottoInterno = RigheDati.Current("CODICELOTTOINTERNO")
                .CodiceLottoEsterno = RigheDati.Current("CODICELOTTOESTERNO")
                .DataLotto = RigheDati.Current("DATALOTTO")
                .DataScadenzaLotto = RigheDati.Current("DATASCADENZALOTTO")
                .Fornitore = RigheDati.Current("FORNITORE")
                .UM = RigheDati.Current("UM")
                .Quantita = RigheDati.Current("QUANTITA")
            End With
            Return ElementoSelezionato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for a single read without a transaction and closes it once the row is
    ''' loaded.
    ''' </summary>
    Public Function RecuperaRigaUbiElabSituazGiacenzeInData(ByVal Chiave As Integer) As RigaUbiElabSituazGiacenzeInData
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim rVal As RigaUbiElabSituazGiacenzeInData = RecuperaRigaUbiElabSituazGiacenzeInData(DBData, Chiave)
            DBData.Close()
            Return rVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaUbiElabSituazGiacenzeInData(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RigaUbiElabSituazGiacenzeInData
        Try
            ' Passing Nothing as the transaction makes the three-argument overload build its
            ' command without one.
            Dim rVal As RigaUbiElabSituazGiacenzeInData = RecuperaRigaUbiElabSituazGiacenzeInData(DBdata, Nothing, Chiave)
            Return rVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaUbiElabSituazGiacenzeInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaUbiElabSituazGiacenzeInData
        Try
            ' Starts from an empty structure, so a key with no row returns default values rather
            ' than Nothing. Nothing is returned only when the query or the mapping fails.
            Dim mElemento As New RigaUbiElabSituazGiacenzeInData
            Dim SQL As String = "SELECT * FROM st_sitgiadt_ubi WHERE CHIAVE=" & Chiave
            Dim DBcmd As OdbcCommand = Nothing
            ' An ODBC command on a connection with an open transaction has to be enlisted in it,
            ' so the transaction is attached whenever one is supplied.
            If DBdataTran Is Nothing Then DBcmd = New OdbcCommand(SQL, DBdata) Else DBcmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim DBdatAdapter As New OdbcDataAdapter(DBcmd)
            Dim DBdatSet As New DataTable
            DBdatAdapter.Fill(DBdatSet)
            Dim TabellaDati As IEnumerator = DBdatSet.Rows.GetEnumerator()
            ' CHIAVE is expected to match at most one row; if several matched, the last one read
            ' would be returned.
            While TabellaDati.MoveNext
                mElemento = RiempiStrutturaRigaUbiElabSituazGiacenzeInData(TabellaDati)
            End While
            Return mElemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all location rows of a situation, or Nothing on failure. An empty list means the
    ''' situation has no location rows.
    ''' </summary>
    Public Function RecuperaRigheUbiElabSituazGiacenzeInData(ByVal ChiaveSituazione As Integer) As Collections.ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim rVal As ArrayList = RecuperaRigheUbiElabSituazGiacenzeInData(DBData, ChiaveSituazione)
            DBData.Close()
            Return rVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheUbiElabSituazGiacenzeInData(ByRef DBdata As OdbcConnection, ByVal ChiaveSituazione As Integer) As Collections.ArrayList
        Try
            Dim rVal As ArrayList = RecuperaRigheUbiElabSituazGiacenzeInData(DBdata, Nothing, ChiaveSituazione)
            Return rVal
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheUbiElabSituazGiacenzeInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSituazione As Integer) As Collections.ArrayList
        Try
            Dim ElencoRigheDati As New ArrayList

            Dim SQL As String = "SELECT * FROM st_sitgiadt_ubi WHERE CHIAVESITUAZIONE=" & ChiaveSituazione
            ' Sorting by product, warehouse, location and lot gives callers a stable grouping
            ' order for the list.
            SQL &= " ORDER BY CODICEPRODOTTO,CODICEMAGAZZINO,CODICEUBICAZIONE,CHIAVELOTTO"
            Dim DBcmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcmd = New OdbcCommand(SQL, DBdata) Else DBcmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim DBdatAdapter As New OdbcDataAdapter(DBcmd)
            Dim DBdatSet As New DataTable
            DBdatAdapter.Fill(DBdatSet)
            Dim TabellaDati As IEnumerator = DBdatSet.Rows.GetEnumerator()
            While TabellaDati.MoveNext
                ' If mapping a row fails, the mapper returns Nothing and that Nothing is still
                ' added, so callers may find null entries in the list.
                ElencoRigheDati.Add(RiempiStrutturaRigaUbiElabSituazGiacenzeInData(TabellaDati))
            End While
            Return ElencoRigheDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function InserisciRigaUbiElabSituazGiacenzeInData( _
                                            ByVal ChiaveRiga As Integer, _
                                            ByVal ChiaveSituazione As Integer, _
                                            ByVal CodiceProdotto As String, _
                                            ByVal CodiceMagazzino As String, _
                                            ByVal CodiceUbicazione As String, _
                                            ByVal ChiaveLotto As Integer, _
                                            ByVal ChiaveTestataLotto As Integer, _
                                            ByVal LottoFittizio As Boolean, _
                                            ByVal TipoLotto As String, _
                                            ByVal CodiceLottoInterno As String, _
                                            ByVal CodiceLottoEsterno As String, _
                                            ByVal DataLotto As Integer, _
                                            ByVal DataScadenzaLotto As Integer, _
                                            ByVal Fornitore As String, _
                                            ByVal UM As String, _
                                            ByVal Quantita As Decimal) As Integer
        ' Returns the new key, or -1 when anything fails. The insert is committed only when the
        ' transactional overload reports a positive key.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim ChiaveUbi As Integer = InserisciRigaUbiElabSituazGiacenzeInData(DBData, DBDataTran, _
                                            ChiaveRiga, _
                                            ChiaveSituazione, _
                                            CodiceProdotto, _
                                            CodiceMagazzino, _
                                            CodiceUbicazione, _
                                            ChiaveLotto, _
                                            ChiaveTestataLotto, _
                                            LottoFittizio, _
                                            TipoLotto, _
                                            CodiceLottoInterno, _
                                            CodiceLottoEsterno, _
                                            DataLotto, _
                                            DataScadenzaLotto, _
                                            Fornitore, _
                                            UM, _
                                            Quantita)
            ' Both -1 (an error) and 0 (no key found after the insert) count as failure and roll
            ' back the insert.
            If ChiaveUbi <= 0 Then Throw New Exception("er_InserisciRigaUbiElabSituazGiacenzeInData")
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveUbi
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova riga di ubicazione dell'elaborazione situazione giacenze in data
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <returns>ritorna chiave riga inserita, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaUbiElabSituazGiacenzeInData( _
                                            ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ChiaveRiga As Integer, _
                                            ByVal ChiaveSituazione As Integer, _
                                            ByVal CodiceProdotto As String, _
                                            ByVal CodiceMagazzino As String, _
                                            ByVal CodiceUbicazione As String, _
                                            ByVal ChiaveLotto As Integer, _
                                            ByVal ChiaveTestataLotto As Integer, _
                                            ByVal LottoFittizio As Boolean, _
                                            ByVal TipoLotto As String, _
                                            ByVal CodiceLottoInterno As String, _
                                            ByVal CodiceLottoEsterno As String, _
                                            ByVal DataLotto As Integer, _
                                            ByVal DataScadenzaLotto As Integer, _
                                            ByVal Fornitore As String, _
                                            ByVal UM As String, _
                                            ByVal Quantita As Decimal) As Integer


        Try
            ' Audit and locking columns are filled from the Login session: INUSE is 0, USERINUSE
            ' gets the session ID, PRGINUSE and STATO are empty, and the current timestamp, user,
            ' application tab and company are recorded.
            Dim SQLString As String = "INSERT INTO st_sitgiadt_ubi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERIGA,CHIAVESITUAZIONE,"
            SQLString &= "CODICEPRODOTTO,CODICEMAGAZZINO,CODICEUBICAZIONE,CHIAVELOTTO,CHIAVETESTATALOTTO,FITTIZIO,TIPOLOTTO,CODICELOTTOINTERNO,CODICELOTTOESTERNO,DATALOTTO,DATASCADENZALOTTO,FORNITORE,UM,QUANTITA)"
            SQLString &= " VALUES(0,'" & Login.SessionID & "','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Login.Azienda & "','',"
            ' The new CHIAVE is computed inside the statement as one more than the highest
            ' existing key, or 1 when the table is empty. With a maximum of 41, the row gets 42.
            ' The alias lets the subquery read the same table the insert writes to.
            SQLString &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM st_sitgiadt_ubi AS NEWK),"
            SQLString &= ChiaveRiga & ","
            SQLString &= ChiaveSituazione & ","
            ' Every text value goes through Utility.ValidateString and is written as a quoted
            ' string literal. The integer keys and dates below are treated the same way.
            SQLString &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceMagazzino, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceUbicazione, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(ChiaveLotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(ChiaveTestataLotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            ' The flag is lowercased to "true" or "false", the form the mapper later parses back
            ' with Boolean.Parse.
            SQLString &= "'" & Utility.ValidateString(LottoFittizio.ToString.ToLower, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(TipoLotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceLottoInterno, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(CodiceLottoEsterno, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(DataLotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(DataScadenzaLotto, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            SQLString &= "'" & Utility.ValidateString(UM, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
            ' Uses the same six-decimal rounding and dot separator as the quantity increments.
            SQLString &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ")"
            Dim DBCmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim nRec As Integer = DBCmd.ExecuteNonQuery
            If nRec <> 1 Then Throw New Exception("er_InserisciRigaSituazioneGiacenzeInData")
            Dim kRiga As Integer = 0
            ' Reads the new key back as the highest CHIAVE stamped with this session's ID. The
            ' query runs inside the same transaction, so the uncommitted row is visible. Because
            ' the inserted key exceeds every existing key, an insert that got 42 reads back 42. No
            ' match yields 0, which the wrapper treats as failure.
            SQLString = "SELECT MAX(CHIAVE) FROM st_sitgiadt_ubi WHERE USERINUSE='" & Login.SessionID & "'"
            DBCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim StrKey As String = DBCmd.ExecuteScalar & ""
            If StrKey <> "" Then kRiga = Integer.Parse(StrKey)
            Return kRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function AggiungiRigaUbiElabSituazGiacenzeInData(ByVal kSituazione As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal CodiceUbicazione As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' A False from the transactional overload is turned into an exception so the Catch
            ' rolls back, and True is returned only after the increment is committed.
            If AggiungiRigaUbiElabSituazGiacenzeInData(DBData, DBDataTran, kSituazione, CodiceProdotto, CodiceMagazzino, CodiceUbicazione, ChiaveLotto, ChiaveTestataLotto, Quantita) = False Then Throw New Exception("er_AggiungiRigaElaborazioneSituazioneGiacenzeInData")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AggiungiRigaUbiElabSituazGiacenzeInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kSituazione As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal CodiceUbicazione As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal) As Boolean
        ' Like the detail-row version, this only increments an existing location row; a missing
        ' row returns False. The logged message carries the product, warehouse and location codes
        ' so the failing combination can be identified.
        Try
            Dim kRiga As Integer = 0
            ' The location code adds a third positional placeholder, bound after product and
            ' warehouse, so the three Add calls below must keep this order.
            Dim SQLString As String = "SELECT CHIAVE FROM st_sitgiadt_ubi WHERE CHIAVESITUAZIONE=" & kSituazione & " AND CODICEPRODOTTO=? AND CODICEMAGAZZINO=? AND CODICEUBICAZIONE=? AND CHIAVELOTTO=" & ChiaveLotto & " AND CHIAVETESTATALOTTO=" & ChiaveTestataLotto
            Dim DBCmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            DBCmd.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            DBCmd.Parameters.AddWithValue("CODICEMAGAZZINO", CodiceMagazzino & "")
            DBCmd.Parameters.AddWithValue("CODICEUBICAZIONE", CodiceUbicazione & "")
            Dim StrKey As String = DBCmd.ExecuteScalar & ""
            ' An empty result leaves kRiga at 0, which sends control to the failure branch.
            If StrKey <> "" Then kRiga = Integer.Parse(StrKey)
            If kRiga <> 0 Then
                ' The quantity literal is formatted as in the detail-row increment: rounded to six
                ' decimals, with a dot separator.
                SQLString = "UPDATE st_sitgiadt_ubi SET QUANTITA = QUANTITA + " & Math.Round(Quantita, 6).ToString.Replace(",", ".") & " WHERE CHIAVE=" & kRiga
                DBCmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
                Dim nRec As Integer = DBCmd.ExecuteNonQuery()
                ' Only one affected row counts as success, and the logged message names the key
                ' whose update failed.
                If nRec <> 1 Then Throw New Exception("er_update_st_sitgiadt_ubi_" & kRiga)
            Else
                Throw New Exception("er_AggiungiRigaUbiElabSituazGiacenzeInData_" & CodiceProdotto & "_" & CodiceMagazzino & "_" & CodiceUbicazione)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the overload that takes a connection and
    ''' transaction. It commits only when that overload returns True and rolls back otherwise.
    ''' </summary>
    Public Function EliminaRigaUbiElabSituazGiacenzeInData(ByVal ChiaveRiga As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The row key is appended to the exception message so the log identifies which
            ' location row could not be deleted.
            If EliminaRigaUbiElabSituazGiacenzeInData(DBData, DBDataTran, ChiaveRiga) = False Then Throw New Exception("er_EliminaRigaUbiElabSituazGiacenzeInData_" & ChiaveRiga)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

End Class
