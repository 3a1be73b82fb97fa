' Reads, inserts, updates and deletes inventory rows in dt_invent_rows, along with the labels,
' attachments and notes tied to a row. Most operations come in two forms. One form opens its own
' connection from Login and, for writes, its own transaction, then commits or rolls back. The
' other form takes the caller's connection and transaction so the work can join a larger unit.
' Errors are logged with Utility.LogRecord and reported as Nothing, -1 or False instead of being
' rethrown. The self-contained forms turn such a return into a thrown exception so that the catch
' rolls everything back.
Imports PWKernel
Imports TelnoVan
Namespace Global.PWKernel

Partial Public Class FunzioniMagazzino
    ''' <summary>
    ''' Copies the columns of the DataRow the enumerator currently points at into a new
    ''' RigaInventario, so the caller must already have had MoveNext return True. Any failed
    ''' conversion is logged and yields Nothing instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaRigaInventario(ByVal RigheDati As IEnumerator) As RigaInventario
        Try
            Dim Risultato As New RigaInventario
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            Risultato.ChiaveInventario = RigheDati.Current("CHIAVEINVENTARIO")
            Risultato.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Risultato.CodiceMagazzino = RigheDati.Current("CODICEMAGAZZINO")
            Risultato.Quantita = RigheDati.Current("QUANTITA")
            ' Flags are stored as text such as "true" or "false", which is what the insert writes.
            ' An empty value means False. Boolean.Parse ignores case but throws on any other text,
            ' which ends in the catch below.
            If RigheDati.Current("AZZERAQUANTITA") <> "" Then
                Risultato.AzzeraQuantita = Boolean.Parse(RigheDati.Current("AZZERAQUANTITA"))
            Else
                Risultato.AzzeraQuantita = False
            End If
            Risultato.ChiaveGiacenzaLottoEsistente = RigheDati.Current("CHIAVEGIACENZALOTTOESISTENTE")
            Risultato.ChiaveTestataLottoEsistente = RigheDati.Current("CHIAVETESTATALOTTOESISTENTE")
            If RigheDati.Current("LOTTOFITTIZIO") <> "" Then
                Risultato.LottoFittizio = Boolean.Parse(RigheDati.Current("LOTTOFITTIZIO"))
            Else
                Risultato.LottoFittizio = False
            End If
            Risultato.TipoLotto = RigheDati.Current("TIPOLOTTO")
            Risultato.NuovoLottoInterno = RigheDati.Current("NUOVOLOTTOINTERNO")
            Risultato.NuovoLottoEsterno = RigheDati.Current("NUOVOLOTTOESTERNO")
            Risultato.DataLotto = RigheDati.Current("DATALOTTO")
            Risultato.DataScadenza = RigheDati.Current("DATASCADENZA")
            Risultato.Fornitore = RigheDati.Current("FORNITORE")
            Risultato.Biglietto = RigheDati.Current("BIGLIETTO")
            Risultato.Etichetta = RigheDati.Current("ETICHETTA")
            Risultato.Ubicazione = RigheDati.Current("UBICAZIONE")
            Risultato.PWInUser = RigheDati.Current("PWINUSER")
            Risultato.PWInDate = RigheDati.Current("PWINDATE")

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection to the company database only for this lookup and closes it after the
    ''' read. A failure is logged and gives Nothing.
    ''' </summary>
    Public Function RecuperaRigaInventario(ByVal Chiave As String) As RigaInventario

        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Risultato As RigaInventario = RecuperaRigaInventario(DBDati, Chiave)
            DBDati.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on an open connection with no transaction, for callers that already hold a
    ''' connection.
    ''' </summary>
    Public Function RecuperaRigaInventario(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As String) As RigaInventario
        Try
            Return RecuperaRigaInventario(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the command with the caller's transaction when one is given, because a command on a
    ''' connection with a pending transaction must be enlisted in it. Only rows with an empty STATO
    ''' whose DITTA is blank or equals the current company are visible.
    ''' </summary>
    Public Function RecuperaRigaInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As RigaInventario

        Try
            ' Starts as an empty object, so a key with no visible row returns this blank
            ' RigaInventario rather than Nothing.
            Dim Risultato As New RigaInventario

            Dim Query As String = "SELECT * FROM dt_invent_rows WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=?"
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(Query, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' ODBC binds "?" markers by position, not by name, so DITTA must be added before
            ' CHIAVE to match the order in the query. Appending "" turns a Nothing value into an
            ' empty string.
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("CHIAVE", Chiave & "")
            Dim DBAdapter = New Odbc.OdbcDataAdapter(DBCommand)
            Dim datTable As New DataTable
            DBAdapter.Fill(datTable)
            Dim Righe As IEnumerator = datTable.Rows.GetEnumerator()
            ' If several rows matched, each overwrites the previous one and the last row read is
            ' returned.
            Do While Righe.MoveNext()
                Risultato = RiempiStrutturaRigaInventario(Righe)
            Loop

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Opens its own company connection for the list lookup and returns Nothing after logging if
    ''' anything fails.
    ''' </summary>
    Public Function RecuperaRigheInventario(ByVal ChiaveInventario As String) As ArrayList

        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Risultato As ArrayList = RecuperaRigheInventario(DBDati, ChiaveInventario)
            DBDati.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs the list lookup on the caller's connection without a transaction.
    ''' </summary>
    Public Function RecuperaRigheInventario(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveInventario As String) As ArrayList

        Try
            Return RecuperaRigheInventario(DBdata, Nothing, ChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns every visible row of one inventory as RigaInventario objects. No match gives an
    ''' empty list, and a failure gives Nothing.
    ''' </summary>
    Public Function RecuperaRigheInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveInventario As String) As ArrayList

        Try
            Dim Risultato As New ArrayList

            Dim Query As String = "SELECT * FROM dt_invent_rows WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEINVENTARIO=?"
            ' Highest key first, so rows inserted later come first, since keys grow by one on each
            ' insert.
            Query &= " ORDER BY CHIAVE DESC"
            Dim DBCommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(Query, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("CHIAVEINVENTARIO", ChiaveInventario & "")
            Dim DBAdapter = New Odbc.OdbcDataAdapter(DBCommand)
            Dim datTable As New DataTable
            DBAdapter.Fill(datTable)
            Dim Righe As IEnumerator = datTable.Rows.GetEnumerator()
            Do While Righe.MoveNext()
                ' A row that fails to map is added as Nothing, so callers iterating the list may
                ' meet Nothing entries.
                Risultato.Add(RiempiStrutturaRigaInventario(Righe))
            Loop

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Wraps the insert in its own transaction and returns the new row key, or -1 after rolling
    ''' back. ChiaveLottoEsistente is passed on as the batch stock key
    ''' (CHIAVEGIACENZALOTTOESISTENTE).
    ''' </summary>
    Public Function InserisciRigaInventario(ByVal ChiaveInventario As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal Quantita As Decimal, ByVal AzzeraQuantita As Boolean, ByVal ChiaveLottoEsistente As Integer, ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String, ByVal NuovoLottoInterno As String, ByVal NuovoLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenza As Integer, ByVal Fornitore As String, ByVal Biglietto As String, ByVal Etichetta As Integer, ByVal Ubicazione As String) As Integer
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBDatiTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction
            Dim Ritorno As Integer = InserisciRigaInventario(DBDati, DBDatiTran, ChiaveInventario, CodiceProdotto, CodiceMagazzino, Quantita, AzzeraQuantita, ChiaveLottoEsistente, ChiaveTestataLotto, LottoFittizio, TipoLotto, NuovoLottoInterno, NuovoLottoEsterno, DataLotto, DataScadenza, Fornitore, Biglietto, Etichetta, Ubicazione)
            ' The inner insert reports failure as -1, and keys start at 1, so any value of zero or
            ' below is turned into an exception here to reach the rollback.
            If Ritorno <= 0 Then
                Throw New Exception("er_InserisciRigaInventario")
            End If
            DBDatiTran.Commit()
            DBDati.Close()
            Return Ritorno
        Catch ex As Exception
            If Not DBDatiTran Is Nothing Then DBDatiTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes the connection on every path, including after a rollback, since the catch
            ' does not close it.
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one row in the caller's transaction and returns its new key, or -1 after logging.
    ''' The key comes from the table itself rather than from the database.
    ''' </summary>
    Public Function InserisciRigaInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveInventario As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal Quantita As Decimal, ByVal AzzeraQuantita As Boolean, ByVal ChiaveGiacenzaLottoEsistente As Integer, ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String, ByVal NuovoLottoInterno As String, ByVal NuovoLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenza As Integer, ByVal Fornitore As String, ByVal Biglietto As String, ByVal Etichetta As Integer, ByVal Ubicazione As String) As Integer
        Try
            Dim Chiave As Integer = 1
            ' The maximum is taken over the whole table, not per company or inventory, so keys
            ' stay unique across all rows. Reading it inside the transaction ties it to the insert
            ' that follows.
            Dim Query As String = "SELECT MAX(CHIAVE) FROM dt_invent_rows"
            Dim DBCommand As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Dim Ris As String = DBCommand.ExecuteScalar & ""
            ' An empty table gives no value, so the key stays 1. Otherwise, for example, a maximum
            ' of 41 gives the key 42.
            If Ris <> "" Then
                Chiave = Integer.Parse(Ris) + 1
            End If

            Query = "INSERT INTO dt_invent_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEINVENTARIO,CODICEPRODOTTO,CODICEMAGAZZINO,QUANTITA,AZZERAQUANTITA,CHIAVEGIACENZALOTTOESISTENTE,"
            Query &= "CHIAVETESTATALOTTOESISTENTE,LOTTOFITTIZIO,TIPOLOTTO,NUOVOLOTTOINTERNO,NUOVOLOTTOESTERNO,DATALOTTO,DATASCADENZA,FORNITORE,BIGLIETTO,ETICHETTA,UBICAZIONE,PWINUSER,PWINDATE)"
            ' INUSE, USERINUSE and PRGINUSE start cleared, and PWDATA takes the database time. The
            ' three markers that follow are bound in the order PWUTENTE, PWPROGRAMMA, DITTA.
            Query &= " VALUES(0,'','',"
            Query &= "CURRENT_TIMESTAMP,?,?,"
            ' STATO is written empty so the new row passes the STATO filter used by the lookups
            ' above.
            Query &= "?,'',"
            ' The remaining values are spliced into the text as quoted literals after
            ' Utility.ValidateString, instead of being bound as parameters.
            Query &= "'" & Utility.ValidateString(Chiave, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(ChiaveInventario, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(CodiceProdotto, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(CodiceMagazzino, TelnoVan.TelnoVan.MatchType.All) & "',"
            ' Rounded to six decimals, with any comma turned into a dot, so a culture that writes
            ' 12,5 still produces the SQL number 12.5.
            Query &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' Lowercased so the stored text is "true" or "false", which
            ' RiempiStrutturaRigaInventario parses back.
            Query &= "'" & Utility.ValidateString(AzzeraQuantita.ToString.ToLower, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(ChiaveGiacenzaLottoEsistente, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(ChiaveTestataLotto, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(LottoFittizio.ToString.ToLower, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(TipoLotto, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(NuovoLottoInterno, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(NuovoLottoEsterno, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(DataLotto, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(DataScadenza, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(Biglietto, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(Etichetta, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "'" & Utility.ValidateString(Ubicazione, TelnoVan.TelnoVan.MatchType.All) & "',"
            ' The current user is recorded as the creator in PWINUSER, and PWINDATE takes the
            ' database time.
            Query &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.All) & "',"
            Query &= "CURRENT_TIMESTAMP"
            Query &= ")"


            DBCommand = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' Added in the same order as the three markers in the VALUES list, because ODBC
            ' ignores the names.
            DBCommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim RigheInserite As Integer = DBCommand.ExecuteNonQuery
            ' Exactly one inserted row counts as success. Anything else is reported as -1 so the
            ' caller can roll back.
            If RigheInserite <> 1 Then
                Throw New Exception("er_InserisciRigaInventario")
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Deletes a row across two databases, company and archive, each in its own transaction. Either
    ''' both take effect or, on any failure before the commits, both are rolled back.
    ''' </summary>
    Public Function Elimina_RigaInventario(ByVal ChiaveRiga As Integer) As Boolean
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBDatiTranAziende As Odbc.OdbcTransaction = Nothing
        Dim DBDatiArchivio As New Odbc.OdbcConnection
        Dim DBDatiTranArchivio As Odbc.OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTranAziende = DBDati.BeginTransaction()

            DBDatiArchivio.ConnectionString = Login.DBArchivioString
            DBDatiArchivio.Open()
            DBDatiTranArchivio = DBDatiArchivio.BeginTransaction()

            Dim Ritorno As Boolean = Elimina_RigaInventario(DBDati, DBDatiTranAziende, DBDatiArchivio, DBDatiTranArchivio, ChiaveRiga)
            If Not Ritorno Then Throw New Exception("er_Elimina_RigaInventario_" & ChiaveRiga)


            ' The company commit comes first. Clearing the variable stops the catch from trying to
            ' roll back an already committed transaction if the archive commit then fails.
            DBDatiTranAziende.Commit()
            DBDatiTranAziende = Nothing
            DBDatiTranArchivio.Commit()
            DBDati.Close()
            DBDatiArchivio.Close()
            Return Ritorno

        Catch ex As Exception
            ' Each transaction that is still live is rolled back, and the archive transaction is
            ' rolled back even after the company one was committed.
            If Not DBDatiTranAziende Is Nothing Then DBDatiTranAziende.Rollback()
            If Not DBDatiTranArchivio Is Nothing Then DBDatiTranArchivio.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
            If DBDatiArchivio.State <> ConnectionState.Closed Then DBDatiArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the row and everything tied to it within the caller's two transactions, returning
    ''' False at the first failing step so the caller can roll back the rest.
    ''' </summary>
    Public Function Elimina_RigaInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer) As Boolean
        Try
            Dim FunzEtic As New FunzioniEtichette(Login)
            ' Pending labels and then regular labels referencing this row are removed first, using
            ' the Inventario reference type and the row key.
            If FunzEtic.EliminaEtichette_InSospeso_DaRiferimento(DBdata, DBdataTran, FunzioniEtichette.TipoRiferimento.Inventario, ChiaveRiga) = False Then
                Throw New Exception("er_elimina")
            End If
            If FunzEtic.EliminaEtichette_DaRiferimento(DBdata, DBdataTran, FunzioniEtichette.TipoRiferimento.Inventario, ChiaveRiga) = False Then
                Throw New Exception("er_elimina")
            End If

            ' The affected count is not checked, so a key with no row still continues to clean up
            ' attachments and notes.
            Dim Query As String = "DELETE FROM dt_invent_rows "
            Query &= " WHERE CHIAVE=" & ChiaveRiga
            Dim DBCommand As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            DBCommand.ExecuteNonQuery()


            ' A Nothing list means the attachment read failed, which stops the delete. An empty
            ' list simply skips the loop.
            Dim Allegati As ArrayList = RecuperaAllegati(DBdata, DBdataTran, ChiaveRiga, Nothing)
            If Allegati Is Nothing Then
                Throw New Exception("er_RecuperaAllegati_" & ChiaveRiga)
            End If

            For Each item As AllegatoInventario In Allegati
                ' Attachments are deleted through both connections, since they involve the archive
                ' database as well as the company one.
                If EliminaAllegatoRigaInventario(DBdata, DBdataTran, DBArchivio, DBArchivioTran, item.Chiave) = False Then
                    Throw New Exception("er_EliminaAllegatoRigaInventario_" & item.Chiave)
                End If
            Next

            Dim Chiavi As New System.Collections.Specialized.StringCollection
            ' The condition is passed as text to Utility.DeleteRecord, which reports failure with
            ' a negative result.
            Chiavi.Add("CHIAVERIGA=" & ChiaveRiga)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_invent_rows_note", Chiavi, True) < 0 Then
                Throw New Exception("er_delete_dt_invent_rows_note_" & ChiaveRiga)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Wraps the update in its own transaction, committing only when the inner call reports True
    ''' and rolling back otherwise.
    ''' </summary>
    Public Function Modifica_RigaInventario(ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal, ByVal CodiceMagazzino As String, ByVal Ubicazione As String, ByVal ChiaveTestataLotto As Integer, ByVal ChiaveGiacenzaLotto As Integer, ByVal Etichetta As Integer, ByVal CodiceProdotto As String) As Boolean
        Dim DBDati As New Odbc.OdbcConnection
        Dim DBDatiTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction
            Dim Ris As Boolean = Modifica_RigaInventario(DBDati, DBDatiTran, ChiaveRiga, Quantita, CodiceMagazzino, Ubicazione, ChiaveTestataLotto, ChiaveGiacenzaLotto, Etichetta, CodiceProdotto)
            If Not Ris Then Throw New Exception("er_Modifica_RigaInventario_" & ChiaveRiga)
            DBDatiTran.Commit()
            DBDati.Close()
            Return Ris
        Catch ex As Exception
            If Not DBDatiTran Is Nothing Then DBDatiTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function
    ''' <summary>
    ''' Changes quantity, product, warehouse, location, batch keys and label of one row by key.
    ''' Unlike the lookups, it does not filter on STATO or DITTA.
    ''' </summary>
    Public Function Modifica_RigaInventario(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Quantita As Decimal, ByVal CodiceMagazzino As String, ByVal Ubicazione As String, ByVal ChiaveTestataLotto As Integer, ByVal ChiaveGiacenzaLotto As Integer, ByVal Etichetta As Integer, ByVal CodiceProdotto As String) As Boolean
        Try
            Dim Query As String = "UPDATE dt_invent_rows SET "
            ' Format "F6" with the invariant culture gives six decimals, as on insert, and a dot,
            ' whatever the current culture: 1234.5678 becomes "1234.567800" in the SQL.
            Query &= "QUANTITA=" & Quantita.ToString("F6", System.Globalization.CultureInfo.InvariantCulture) & ","
            ' The three text fields are bound through markers, while the integers are concatenated
            ' as plain numbers.
            Query &= "CODICEPRODOTTO=?,"
            Query &= "CODICEMAGAZZINO=?,"
            Query &= "UBICAZIONE=?,"
            Query &= "CHIAVETESTATALOTTOESISTENTE=" & ChiaveTestataLotto & ","
            Query &= "CHIAVEGIACENZALOTTOESISTENTE=" & ChiaveGiacenzaLotto & ","
            Query &= "ETICHETTA=" & Etichetta
            Query &= " WHERE CHIAVE=" & ChiaveRiga

            Dim DBCommand As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' Added in marker order: product, warehouse, location.
            DBCommand.Parameters.AddWithValue("CODICEPRODOTTO", CodiceProdotto & "")
            DBCommand.Parameters.AddWithValue("CODICEMAGAZZINO", CodiceMagazzino & "")
            DBCommand.Parameters.AddWithValue("UBICAZIONE", Ubicazione & "")
            ' Exactly one updated row is required, so an unknown key makes the method return False
            ' and the wrapper roll back.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_UPDAERiga_" & ChiaveRiga)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the current row of an open reader into an AllegatoInventario, so the caller must
    ''' already have called Read. A failed conversion gives Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoInventario(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoInventario
        Try
            Dim Risultato As New AllegatoInventario

            Risultato.Chiave = DBRead("CHIAVE")
            Risultato.ChiaveRigaInventario = DBRead("CHIAVERIGAINVENTARIO")
            Risultato.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            Risultato.Descrizione = DBRead("DESCRIZIONE")
            Risultato.TipoDocumento = DBRead("TIPODOCUMENTO")

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own company connection and reads the attachment without a transaction. The Finally
    ''' block closes the connection even when the read throws.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoInventario
        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Risultato As AllegatoInventario = RecuperaAllegato(DBDati, Nothing, Chiave)
            DBDati.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the attachment on the caller's connection, passing Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AllegatoInventario

        Try
            Return RecuperaAllegato(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

End Class
End Namespace
