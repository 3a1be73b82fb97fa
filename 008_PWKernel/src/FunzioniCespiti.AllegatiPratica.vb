' Stores, reads, edits and deletes the attachment rows of dt_cespiti_prat_all, deletes rows of
' dt_cespiti_ric_all, and reads header notes from dt_cespiti_ric_note. Each attachment row holds a
' CODICEDOCUMENTO that points to a document managed through FunzioniDocumentale. Most operations
' come as overload chains. A public entry point opens its own ODBC connection or connections and
' delegates to an overload that takes connection and transaction. That overload does the SQL work.
' Write entry points open both the company data connection and the archive connection, run the
' worker inside a transaction on each, then commit both or roll both back. Failures are logged
' with Utility.LogRecord and returned as False, 0 or Nothing instead of being rethrown.
Partial Public Class FunzioniCespiti

    ''' <summary>
    ''' Deletes one new-request attachment inside the caller's transactions. The row is deleted
    ''' first and its document second, so if the document deletion fails the function returns False
    ''' and the caller must roll back DBdataTran to restore the row. If no attachment with a
    ''' positive Chiave is found, nothing is deleted and the function still returns True.
    ''' </summary>
    Public Function EliminaAllegatoNuovaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Chiave As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Allegato As AllegatoNuovaRichiesta = RecuperaAllegatoNuovaRichiesta(DBdata, DBdataTran, Chiave, UsaDitta)
            ' A key of 0 or less means no matching attachment. The delete is skipped and the
            ' result is success.
            If Allegato.Chiave > 0 Then
                Dim sKey As New Specialized.StringCollection
                sKey.Add("CHIAVE=" & CLng(Allegato.Chiave).ToString(Globalization.CultureInfo.InvariantCulture))
                If UsaDitta Then
                    ' When UsaDitta is set, the delete matches only rows whose DITTA is null,
                    ' empty or equal to Login.Azienda, the same filter that every read in this
                    ' file uses.
                    sKey.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
                End If
                ' A count of zero or fewer affected rows is treated as a failure and turned into
                ' an exception, so the document is never deleted without its row.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_cespiti_ric_all", sKey, True) <= 0 Then
                    Throw New Exception("er_DeleteRecord")
                End If

                ' Both connections and both transactions are passed on, so the document deletion
                ' joins the same units of work that the caller commits or rolls back.
                Dim fd As New FunzioniDocumentale(Login)
                If Not fd.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current reader row into a new AllegatoPratica by column name. A column value that
    ''' cannot convert to its field throws, is logged, and yields Nothing instead of a partial
    ''' object.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoPratica(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoPratica
        Try
            Dim Allegato As New AllegatoPratica
            Allegato.Chiave = DBRead("CHIAVE")
            Allegato.ChiavePratica = DBRead("CHIAVEPRATICA")
            Allegato.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            Allegato.Descrizione = DBRead("DESCRIZIONE")
            Allegato.TipoDocumento = DBRead("TIPODOCUMENTO")
            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point. It opens a connection from Login.DBAziendaString, reads without a
    ''' transaction, and always closes the connection in Finally. Any failure returns Nothing.
    ''' </summary>
    Public Function RecuperaAllegatoPratica(ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoPratica
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaAllegatoPratica = RecuperaAllegatoPratica(DBdata, Nothing, Chiave, UsaDitta)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatoPratica = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs on a connection the caller already opened and passes no transaction. The connection is
    ''' left open for the caller.
    ''' </summary>
    Public Function RecuperaAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoPratica
        Try
            RecuperaAllegatoPratica = RecuperaAllegatoPratica(DBdata, Nothing, Chiave, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatoPratica = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the actual read by CHIAVE. It returns Nothing when no row matches. If several rows
    ''' match, each one overwrites Allegato and the last row read wins, for example the same CHIAVE
    ''' stored under different DITTA values when UsaDitta is False.
    ''' </summary>
    Public Function RecuperaAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As AllegatoPratica
        Try
            Dim Allegato As AllegatoPratica = Nothing
            Dim Sqlquery As String = "SELECT * FROM dt_cespiti_prat_all WHERE CHIAVE=" & Chiave
            If UsaDitta Then
                Sqlquery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If
            Dim DBCom As Odbc.OdbcCommand = Nothing
            ' A command may only be bound to a transaction when one exists. Passing Nothing
            ' selects the plain constructor, so the same method serves both transactional and
            ' non-transactional callers.
            If DBdataTran Is Nothing Then
                DBCom = New Odbc.OdbcCommand(Sqlquery, DBdata)
            Else
                DBCom = New Odbc.OdbcCommand(Sqlquery, DBdata, DBdataTran)
            End If

            Dim DBRead As Odbc.OdbcDataReader = DBCom.ExecuteReader
            Do While DBRead.Read
                Allegato = RiempiStrutturaAllegatoPratica(DBRead)
            Loop
            ' The reader is closed before returning because a later command on the same connection
            ' may need it free.
            DBRead.Close()

            Return Allegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone list read by practice. It opens and closes its own connection and returns Nothing
    ''' instead of an empty list on any failure.
    ''' </summary>
    Public Function RecuperaAllegatiPratica(ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaAllegatiPratica = RecuperaAllegatiPratica(DBdata, ChiavePratica, UsaDitta, TipoDocumento)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatiPratica = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAllegatiPratica(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            RecuperaAllegatiPratica = RecuperaAllegatiPratica(DBdata, Nothing, ChiavePratica, UsaDitta, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAllegatiPratica = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every attachment of ChiavePratica, newest first by PWDATA, optionally limited to one
    ''' TIPODOCUMENTO. When no row matches, the result is an empty ArrayList, which callers can tell
    ''' apart from the Nothing returned on error.
    ''' </summary>
    Public Function RecuperaAllegatiPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim Allegati As New ArrayList

            Dim Sqlquery As String = "SELECT * FROM dt_cespiti_prat_all WHERE CHIAVEPRATICA = " & ChiavePratica
            If UsaDitta Then
                Sqlquery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If
            ' Appending "" turns Nothing into an empty string, so both Nothing and "" skip the
            ' type filter. Single quotes are doubled, so "L'atto" becomes 'L''atto' in the SQL.
            If (TipoDocumento & "") <> "" Then
                Sqlquery &= " AND TIPODOCUMENTO='" & TipoDocumento.Replace("'", "''") & "'"
            End If
            Sqlquery &= " ORDER BY PWDATA DESC"
            Dim DBCom As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCom = New Odbc.OdbcCommand(Sqlquery, DBdata)
            Else
                DBCom = New Odbc.OdbcCommand(Sqlquery, DBdata, DBdataTran)
            End If

            Dim DBRead As Odbc.OdbcDataReader = DBCom.ExecuteReader
            Do While DBRead.Read
                ' A row whose fill fails adds a Nothing element instead of stopping the loop, so
                ' consumers of the list may meet Nothing items.
                Allegati.Add(RiempiStrutturaAllegatoPratica(DBRead))
            Loop
            DBRead.Close()

            Return Allegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for adding an attachment. It opens the data and archive
    ''' connections, each with its own transaction, and runs the worker. It commits both only when
    ''' the worker returns a positive key, and returns that key, or 0 on any failure.
    ''' </summary>
    Public Function InserisciAllegatoPratica(ByVal ChiavePratica As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal UsaDitta As Boolean) As Integer
        Dim DbDatiCespiti As New Odbc.OdbcConnection
        Dim DbTranDatiCespiti As Odbc.OdbcTransaction = Nothing
        Dim DbArchivio As New Odbc.OdbcConnection
        Dim DbTranArchivio As Odbc.OdbcTransaction = Nothing
        Try
            DbDatiCespiti.ConnectionString = Login.DBAziendaString
            DbDatiCespiti.Open()
            DbTranDatiCespiti = DbDatiCespiti.BeginTransaction()
            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()
            DbTranArchivio = DbArchivio.BeginTransaction()

            ' DataDocumento arrives here as a String and is implicitly converted to the worker's
            ' Integer parameter. A non-numeric value throws at this call and ends in rollback and
            ' a result of 0.
            Dim ChiaveAllegato As Integer = InserisciAllegatoPratica(DbDatiCespiti, DbTranDatiCespiti, DbArchivio, DbTranArchivio, ChiavePratica, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo, UsaDitta)
            If ChiaveAllegato <= 0 Then
                Throw New Exception("er_InserisciAllegatoPratica")
            Else
                DbTranDatiCespiti.Commit()
                ' Clearing the reference after commit keeps the Catch block from calling Rollback
                ' on an already committed data transaction if the archive commit then throws.
                DbTranDatiCespiti = Nothing
                DbTranArchivio.Commit()
                DbDatiCespiti.Close()
                DbArchivio.Close()
                Return ChiaveAllegato
            End If
        Catch ex As Exception
            ' Either transaction may still be Nothing if the failure happened while opening
            ' connections. Each rollback is therefore guarded separately.
            If DbTranDatiCespiti Is Nothing = False Then
                DbTranDatiCespiti.Rollback()
            End If
            If DbTranArchivio Is Nothing = False Then
                DbTranArchivio.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' The success path has already closed the connections. The state check lets Finally
            ' close them only when an exception skipped that path, without closing twice.
            If DbDatiCespiti.State <> ConnectionState.Closed Then
                DbDatiCespiti.Close()
            End If
            If DbArchivio.State <> ConnectionState.Closed Then
                DbArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Worker that adds an attachment within the caller's transactions. It first checks that the
    ''' practice exists. It then picks the next CHIAVE, saves the uploaded file through
    ''' FunzioniDocumentale and inserts the row that links both. It returns the new CHIAVE, or 0 if
    ''' any step fails.
    ''' </summary>
    Public Function InserisciAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal UsaDitta As Boolean) As Integer
        Try
            ' The practice header must exist and have a positive key. Otherwise nothing is saved.
            Dim TestataPratica As Pratica = RecuperaPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta)
            If TestataPratica.Chiave <= 0 Then
                Throw New Exception("er_TestataPratica")
            End If

            ' The new key is MAX(CHIAVE)+1 among the rows visible under the DITTA filter, or 1 if
            ' there are none. For example, a maximum of 41 gives 42. Because it is read inside the
            ' transaction, it counts rows this transaction has already inserted.
            Dim ChiaveAllegato As Integer = 1
            Dim Sqlquery As String = "SELECT MAX(CHIAVE) FROM dt_cespiti_prat_all"
            If UsaDitta Then
                Sqlquery &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If
            Dim Sqlcom As New Odbc.OdbcCommand(Sqlquery, DBdata, DBdataTran)
            ' Concatenating "" turns a null MAX, which comes back for an empty table, into "". The
            ' trim check then keeps the default of 1.
            Dim MaxChiave As String = Sqlcom.ExecuteScalar & ""
            If MaxChiave.Trim <> "" Then
                ChiaveAllegato = Integer.Parse(MaxChiave) + 1
            End If

            Dim fd As New FunzioniDocumentale(Login)
            Dim NomeFile As String = OriginalUploadedFile & ""
            ' The extension is the text from the last dot, but only if that dot comes after the
            ' last backslash. "C:\docs\foto.jpg" gives ".jpg". "C:\my.dir\file" and "file" both
            ' give "".
            Dim Estensione As String = If(NomeFile.LastIndexOf(".") > NomeFile.LastIndexOf("\"), NomeFile.Substring(NomeFile.LastIndexOf("."), NomeFile.Length - NomeFile.LastIndexOf(".")), "")
            ' Keeps the text after the last backslash. With no backslash, LastIndexOf returns -1
            ' and the start becomes 0, so "foto.jpg" stays whole, and "C:\docs\foto.jpg" also
            ' gives "foto.jpg".
            Dim NomeFileSenzaPercorso As String = NomeFile.ToString.Substring(NomeFile.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives in encrypted form. The decrypted value is what SalvaFile
            ' receives as its source file.
            Dim SourceFile As String = Utility.DecryptData(FileTemporaneo)

            Dim NomeDocumento As String = "Allegato Pratica"
            ' An empty or blank description falls back to the fixed name "Allegato Pratica" for
            ' the stored document, while the row keeps the original description.
            If (DescrizioneAllegato & "").Trim <> "" Then
                NomeDocumento = DescrizioneAllegato
            End If

            ' The document is saved with the link "PRATICACESPITE" and ChiavePratica, and the dot
            ' is stripped from the extension, so ".jpg" becomes "jpg". A returned key of 0 is the
            ' failure signal. That key becomes CODICEDOCUMENTO of the new row.
            Dim ChiaveFile As Long = fd.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeFileSenzaPercorso, SourceFile, 0, NomeDocumento, TipoDocumento & "", NumeroDocumento, "PRATICACESPITE", ChiavePratica, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            If ChiaveFile = 0 Then
                Throw New Exception("er_SalvaFile")
            End If

            Dim Inserito As Integer = InserisciRigaAllegatoPratica(DBdata, DBdataTran, ChiaveAllegato, ChiavePratica, ChiaveFile, DescrizioneAllegato, TipoDocumento, UsaDitta)
            If Inserito <= 0 Then
                Throw New Exception("er_inserisciallegato")
            End If

            ' Inserito is the CHIAVE that InserisciRigaAllegatoPratica echoes back, which is the
            ' key computed above.
            Return Inserito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Inserts one dt_cespiti_prat_all row inside the caller's transaction and returns the Chiave
    ''' it was given, or 0 on failure. It generates no key itself, so the caller must supply a
    ''' unique CHIAVE.
    ''' </summary>
    Public Function InserisciRigaAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiavePratica As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Integer
        Try
            Dim sqlString As String = "INSERT INTO dt_cespiti_prat_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEPRATICA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            ' INUSE, USERINUSE and PRGINUSE start as 0, '' and ''. The audit columns take the
            ' database's current timestamp together with Login.Utente and
            ' Login.ApplicazioneDelTab.
            sqlString &= " VALUES(0,'','',"
            sqlString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' With UsaDitta the row is stamped with Login.Azienda. Without it, DITTA is empty,
            ' which every DITTA filter in this file also accepts.
            If UsaDitta Then
                sqlString &= "'" & Login.Azienda & "',"
            Else
                sqlString &= "'',"
            End If
            sqlString &= "'',"
            sqlString &= Chiave & ","
            sqlString &= ChiavePratica & ","
            sqlString &= CodiceDocumento & ","
            sqlString &= "'" & Utility.ValidateString(DescrizioneAllegato, 4) & "',"
            sqlString &= "'" & Utility.ValidateString(TipoDocumento, 4) & "')"

            Dim DBCom As New Odbc.OdbcCommand(sqlString, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success. Any other count is turned into an
            ' exception and a result of 0.
            If Not DBCom.ExecuteNonQuery = 1 Then
                Throw New Exception("er_inseriscirigaallegato")
            Else
                Return Chiave
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for editing an attachment. It follows the same open, run,
    ''' commit-or-rollback pattern as the insert, and implicitly converts DataDocumento from String
    ''' to the worker's Integer parameter at the call.
    ''' </summary>
    Public Function ModificaAllegatoPratica(ByVal ChiavePratica As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DbDatiCespiti As New Odbc.OdbcConnection
        Dim DbTranDatiCespiti As Odbc.OdbcTransaction = Nothing
        Dim DbArchivio As New Odbc.OdbcConnection
        Dim DbTranArchivio As Odbc.OdbcTransaction = Nothing
        Try
            DbDatiCespiti.ConnectionString = Login.DBAziendaString
            DbDatiCespiti.Open()
            DbTranDatiCespiti = DbDatiCespiti.BeginTransaction()
            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()
            DbTranArchivio = DbArchivio.BeginTransaction()

            If Not ModificaAllegatoPratica(DbDatiCespiti, DbTranDatiCespiti, DbArchivio, DbTranArchivio, ChiavePratica, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, UsaDitta) Then
                Throw New Exception("er_ModificaAllegatoPratica")
            Else
                DbTranDatiCespiti.Commit()
                DbTranDatiCespiti = Nothing
                DbTranArchivio.Commit()
                DbDatiCespiti.Close()
                DbArchivio.Close()
                Return True
            End If
        Catch ex As Exception
            If DbTranDatiCespiti Is Nothing = False Then
                DbTranDatiCespiti.Rollback()
            End If
            If DbTranArchivio Is Nothing = False Then
                DbTranArchivio.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbDatiCespiti.State <> ConnectionState.Closed Then
                DbDatiCespiti.Close()
            End If
            If DbArchivio.State <> ConnectionState.Closed Then
                DbArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Worker for an edit. It requires an existing practice with a positive key, then delegates to
    ''' ModificaRigaAllegatoPratica, and returns False if either check fails.
    ''' </summary>
    Public Function ModificaAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim TestataPratica As Pratica = RecuperaPratica(DBdata, DBdataTran, ChiavePratica, UsaDitta)
            If TestataPratica.Chiave <= 0 Then
                Throw New Exception("er_TestataPratica")
            End If

            If Not ModificaRigaAllegatoPratica(DBdata, DBdataTran, ChiaveAllegato, ChiavePratica, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento, UsaDitta) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row's description, type and audit columns, then the document's attributes.
    ''' Numero and Data only reach the document and are not stored in dt_cespiti_prat_all.
    ''' </summary>
    Public Function ModificaRigaAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiavePratica As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim fd As New FunzioniDocumentale(Login)

            Dim sqlstring As String = "UPDATE dt_cespiti_prat_all SET"
            sqlstring &= " PWDATA=CURRENT_TIMESTAMP,"
            sqlstring &= " PWUTENTE='" & Login.Utente & "',"
            sqlstring &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            sqlstring &= " DESCRIZIONE='" & Utility.ValidateString((Descrizione & ""), 4) & "',"
            sqlstring &= " TIPODOCUMENTO='" & (Tipo & "").Replace("'", "''") & "'"
            ' The update is keyed by ChiaveAllegato alone, plus the DITTA filter when UsaDitta is
            ' set.
            sqlstring &= " WHERE CHIAVE = " & ChiaveAllegato
            If UsaDitta Then
                sqlstring &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            End If

            Dim DBCom As New Odbc.OdbcCommand(sqlstring, DBdata, DBdataTran)
            ' Exactly one updated row is required. Zero rows, for example an unknown key or
            ' another company's row, becomes a failure.
            If Not DBCom.ExecuteNonQuery = 1 Then
                Throw New Exception("er_modificarigaallegato")
            End If

            ' ModificaAttributiFile receives none of the connections or transactions passed here.
            ' If it returns False, only the rollback of DBdataTran by the caller undoes the row
            ' update above.
            If Not fd.ModificaAttributiFile(ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then
                Throw New Exception("er_modificadocumentoallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Transactional entry point for deleting a practice attachment by key. It uses the same
    ''' two-connection commit-or-rollback pattern as the insert and edit.
    ''' </summary>
    Public Function EliminaAllegatoPratica(ByVal Chiave As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DbDatiCespiti As New Odbc.OdbcConnection
        Dim DbTranDatiCespiti As Odbc.OdbcTransaction = Nothing
        Dim DbArchivio As New Odbc.OdbcConnection
        Dim DbTranArchivio As Odbc.OdbcTransaction = Nothing
        Try
            DbDatiCespiti.ConnectionString = Login.DBAziendaString
            DbDatiCespiti.Open()
            DbTranDatiCespiti = DbDatiCespiti.BeginTransaction()
            DbArchivio.ConnectionString = Login.DBArchivioString
            DbArchivio.Open()
            DbTranArchivio = DbArchivio.BeginTransaction()

            ' Chiave is a String here and is implicitly converted to Integer when the worker looks
            ' up the row. A non-numeric key therefore fails and leads to rollback.
            If Not EliminaAllegatoPratica(DbDatiCespiti, DbTranDatiCespiti, DbArchivio, DbTranArchivio, Chiave, UsaDitta) Then
                Throw New Exception("er_EliminaAllegato")
            Else
                DbTranDatiCespiti.Commit()
                DbTranDatiCespiti = Nothing
                DbTranArchivio.Commit()
                DbDatiCespiti.Close()
                DbArchivio.Close()
                Return True
            End If
        Catch ex As Exception
            If DbTranDatiCespiti Is Nothing = False Then
                DbTranDatiCespiti.Rollback()
            End If
            If DbTranArchivio Is Nothing = False Then
                DbTranArchivio.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbDatiCespiti.State <> ConnectionState.Closed Then
                DbDatiCespiti.Close()
            End If
            If DbArchivio.State <> ConnectionState.Closed Then
                DbArchivio.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes the dt_cespiti_prat_all row and then its document within the caller's transactions.
    ''' It returns True, without doing anything, when no attachment with a positive key matches.
    ''' </summary>
    Public Function EliminaAllegatoPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Chiave As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Allegato As AllegatoPratica = RecuperaAllegatoPratica(DBdata, DBdataTran, Chiave, UsaDitta)
            If Allegato.Chiave > 0 Then
                Dim sKey As New Specialized.StringCollection
                sKey.Add("CHIAVE=" & CLng(Allegato.Chiave).ToString(Globalization.CultureInfo.InvariantCulture))
                If UsaDitta Then
                    sKey.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') ")
                End If
                ' The exception text includes the requested key, so the logged error identifies
                ' which attachment could not be deleted.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_cespiti_prat_all", sKey, True) <= 0 Then
                    Throw New Exception("er_delete_dt_cespiti_prat_all_" & Chiave)
                End If

                Dim fd As New FunzioniDocumentale(Login)
                ' The document key comes from the row read before the delete, because the row is
                ' gone once DeleteRecord succeeds.
                If Not fd.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.CodiceDocumento) Then
                    Throw New Exception("er_EliminaFile")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for a request's header notes. It opens its own connection, reads
    ''' without a transaction and returns Nothing on failure. The default return mode is Html.
    ''' </summary>
    Public Function RecuperaNoteTestataNuovaRichiesta(ByVal ChiaveRichiesta As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaNoteTestataNuovaRichiesta = RecuperaNoteTestataNuovaRichiesta(DBData, Nothing, ChiaveRichiesta, UsaDitta, ModalitaRestituzione)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaNoteTestataNuovaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRichiesta As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Return RecuperaNoteTestataNuovaRichiesta(DBdata, Nothing, ChiaveRichiesta, UsaDitta, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the filter and the extra column list, then lets FunzioniCommenti.PrelevaNote read
    ''' dt_cespiti_ric_note and shape the notes in the requested mode.
    ''' </summary>
    Public Function RecuperaNoteTestataNuovaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRichiesta As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList
        Try
            Dim Commenti As New FunzioniCommenti(Login)
            Dim WhereCondition As New Specialized.StringCollection
            ' The note rows are selected by CHIAVERICHIESTA. Any company filtering is left to
            ' PrelevaNote through the UsaDitta argument.
            WhereCondition.Add("CHIAVERICHIESTA=" & ChiaveRichiesta)

            Dim FieldsSelected As New Specialized.StringCollection
            ' CHIAVERICHIESTA and RIPORTASUPDF are the extra columns asked for from each note row.
            FieldsSelected.Add("CHIAVERICHIESTA")
            FieldsSelected.Add("RIPORTASUPDF")

            Dim Result As ArrayList = Nothing

            Return Commenti.PrelevaNote(DBdata, DBdataTran, "dt_cespiti_ric_note", ModalitaRestituzione, WhereCondition, FieldsSelected, UsaDitta, "", "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for a single note by its key. It opens and closes its own connection
    ''' and returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaNotaTestataNuovaRichiesta(ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaNotaTestataNuovaRichiesta = RecuperaNotaTestataNuovaRichiesta(DBData, Nothing, ChiaveNota, UsaDitta, ModalitaRestituzione)
            DBData.Close()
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
    ''' Uses a caller's connection without a transaction by passing Nothing to the transaction-aware
    ''' overload. The connection stays open for the caller.
    ''' </summary>
    Public Function RecuperaNotaTestataNuovaRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveNota As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As FunzioniCommenti.Nota
        Try
            Return RecuperaNotaTestataNuovaRichiesta(DBdata, Nothing, ChiaveNota, UsaDitta, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
