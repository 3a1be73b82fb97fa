' Manages notes and file attachments for equipment maintenance checks, kept in the tables
' dt_attr_coman_note and dt_attr_coman_all, plus a row mapper for analysis readings. Most
' operations come as a public overload that opens its own connections from Login, begins
' transactions, delegates and then commits or rolls back, paired with an overload that works on a
' connection and transaction supplied by the caller so it can join a larger unit of work.
' Attachments span two databases: FunzioniDocumentale stores the file through the archive
' connection and returns a document id, and the attachment row in the company database keeps that
' id in CODICEDOCUMENTO. For that reason an insert saves the file before writing the row, and a
' delete reads the row for the id before removing the row and then the file. Each method catches
' its own exceptions, logs them with Utility.LogRecord and reports failure as False, Nothing, 0 or
' -1 instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAttrezzature

#Region "Nota Controllo"
    ''' <summary>
    ''' Updates a note through FunzioniCommenti on dt_attr_coman_note and also sets POSIZIONE and
    ''' RIPORTASUREPORT, passed as ready-made SET fragments. It runs inside the caller's transaction
    ''' and never commits, so the caller decides whether the change is kept.
    ''' </summary>
    Public Function ModificaNotaContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                 ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal Posizione As String, ByVal RiportaSuReport As Boolean) As Boolean
        Try
            Dim FNote As New FunzioniCommenti(Login)
            Dim ListaCampi As New System.Collections.Specialized.StringCollection
            ' Appending "" turns a Nothing Posizione into an empty string, and doubling single
            ' quotes keeps the literal valid, so "l'armadio" is written as 'l''armadio'.
            ListaCampi.Add("POSIZIONE='" & (Posizione & "").Replace("'", "''") & "'")
            ' Boolean.ToString gives "True" or "False", so the column receives the lowercase text
            ' 'true' or 'false'.
            ListaCampi.Add("RIPORTASUREPORT='" & RiportaSuReport.ToString.ToLower & "'")

            ' A False result from ModificaCommento becomes an exception, so it is logged in the
            ' catch and reported as False, and the caller's transaction is left to roll back.
            If Not FNote.ModificaCommento(DBdata, DBdataTran, "dt_attr_coman_note", ChiaveNota, Nota, ListaCampi, False, True) _
                Then Throw New Exception("er_ModificaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single note in its own transaction by delegating to the overload that takes a
    ''' connection, and commits only when that call succeeds.
    ''' </summary>
    Public Function EliminaNotaContrManuten(ByVal ChiaveNota As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' A failed inner call is turned into an exception so the catch rolls the transaction
            ' back.
            If (Not EliminaNotaContrManuten(DBdata, DBdataTran, ChiaveNota)) Then
                Throw New Exception("er_EliminaNotaContrManuten")
            End If

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran stays Nothing when Open or BeginTransaction fails, so a rollback is only
            ' attempted once a transaction exists.
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Guarantees the connection is closed when an exception left it open. On the success
            ' path it was already closed above.
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the note whose CHIAVE equals ChiaveNota inside the caller's transaction. For
    ''' ChiaveNota 42 the condition handed to EliminaCommento is "CHIAVE=42".
    ''' </summary>
    Public Function EliminaNotaContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Try
            Dim FNote As New FunzioniCommenti(Login)
            Dim ListaChiavi As New System.Collections.Specialized.StringCollection
            ListaChiavi.Add("CHIAVE=" & ChiaveNota)

            If (Not FNote.EliminaCommento(DBdata, DBdataTran, "dt_attr_coman_note", ListaChiavi)) Then Throw New Exception("er_EliminaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    '------------------------------------------------------------------------------------------------------

#End Region

#Region "Allegati Contr manutenzione"

    ''' <summary>
    ''' Copies the five attachment columns of the reader's current row into a new
    ''' AllegatoContrManuten. If any column is missing or its value cannot be assigned, the error is
    ''' logged and Nothing is returned, so callers can receive Nothing in place of a record.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoContrManuten(ByRef DBRead As System.Data.IDataReader) As AllegatoContrManuten
        Try
            Dim ris As New AllegatoContrManuten
            ris.Chiave = DBRead.Item("CHIAVE")
            ris.ChiaveContrManuten = DBRead.Item("CHIAVECONTRMANUTEN")
            ris.CodiceDocumento = DBRead.Item("CODICEDOCUMENTO")
            ris.Descrizione = DBRead.Item("DESCRIZIONE")
            ris.TipoDocumento = DBRead.Item("TIPODOCUMENTO")

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one attachment by key on a connection of its own, with no transaction. It returns
    ''' Nothing when the key is not found or an error occurs.
    ''' </summary>
    Public Function RecuperaAllegatoContrManuten(ByVal Chiave As Integer) As AllegatoContrManuten
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris As AllegatoContrManuten = RecuperaAllegatoContrManuten(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for a caller that holds an open connection but no transaction. It
    ''' passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoContrManuten
        Try
            Return RecuperaAllegatoContrManuten(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the row by CHIAVE. The command is bound to the transaction only when one is given,
    ''' because ADO.NET refuses to run a command on a connection with a pending transaction unless
    ''' the command carries that transaction.
    ''' </summary>
    Public Function RecuperaAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoContrManuten
        Try
            Dim ris As AllegatoContrManuten = Nothing
            Dim SQL As String = "SELECT * FROM dt_attr_coman_all WHERE CHIAVE=" & Chiave
            Dim DBCom As OdbcCommand = Nothing

            If (DBdataTran Is Nothing) Then
                DBCom = New OdbcCommand(SQL, DBdata)
            Else
                DBCom = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If

            ' Fill buffers the whole result in a DataTable, and CreateDataReader then walks this
            ' in-memory copy, so no live reader is left open on the connection.
            Dim DBdataAdapter As New OdbcDataAdapter(DBCom)
            Dim myDataTable As New DataTable
            DBdataAdapter.Fill(myDataTable)
            Dim righe As System.Data.IDataReader = myDataTable.CreateDataReader

            ' With no matching row ris stays Nothing. If several rows matched, the last one read
            ' would be the one returned.
            While righe.Read
                ris = RiempiStrutturaAllegatoContrManuten(righe)
            End While

            righe.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the attachments of a maintenance check on a connection of its own. TipoDocumento
    ''' optionally narrows the list to one document type.
    ''' </summary>
    Public Function RecuperaAllegatiContrManuten(ByVal ChiaveContrManuten As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ris As ArrayList = RecuperaAllegatiContrManuten(DBdata, Nothing, ChiaveContrManuten, TipoDocumento)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaAllegatiContrManuten(ByRef DBdata As OdbcConnection, ByVal ChiaveContrManuten As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Return RecuperaAllegatiContrManuten(DBdata, Nothing, ChiaveContrManuten, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every attachment row for ChiaveContrManuten as an ArrayList of AllegatoContrManuten.
    ''' The list is empty when nothing matches and the method returns Nothing on error, so callers
    ''' must tell these two cases apart.
    ''' </summary>
    Public Function RecuperaAllegatiContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrManuten As Integer, Optional ByVal TipoDocumento As String = Nothing) As ArrayList
        Try
            Dim ris As New ArrayList
            Dim SQL As String
            SQL = "SELECT * FROM dt_attr_coman_all WHERE CHIAVECONTRMANUTEN=" & ChiaveContrManuten
            ' The empty Then branch means that a Nothing or blank type adds no filter. A type of
            ' "PDF" appends " AND TIPODOCUMENTO='PDF'", with any quotes doubled.
            If (TipoDocumento Is Nothing OrElse TipoDocumento.Trim = "") Then
            Else
                SQL = SQL + " AND TIPODOCUMENTO='" & TipoDocumento.Replace("'", "''") & "'"
            End If

            Dim DBCom As OdbcCommand = Nothing

            If (DBdataTran Is Nothing) Then
                DBCom = New OdbcCommand(SQL, DBdata)
            Else
                DBCom = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If

            Dim DBdataAdapter As New OdbcDataAdapter(DBCom)
            Dim myDataTable As New DataTable
            DBdataAdapter.Fill(myDataTable)
            Dim righe As System.Data.IDataReader = myDataTable.CreateDataReader

            While righe.Read
                ' An entry is Nothing when mapping its row failed, so consumers of the list should
                ' expect that.
                ris.Add(RiempiStrutturaAllegatoContrManuten(righe))
            End While

            righe.Close()

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts the attachment row in the caller's transaction and returns its new CHIAVE, or -1 on
    ''' failure. CodiceDocumento must be the id already returned by the document archive.
    ''' </summary>
    Private Function InserisciAllegatoContrManuten_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveContrManuten As Integer, ByVal CodiceDocumento As Integer, _
                                       ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal TipoImmagine As String) As Integer

        '----- ALLEGATO ----
        Try
            ' The key is computed as MAX(CHIAVE)+1 within the caller's transaction: an empty table
            ' starts at 1, and a current maximum of 41 gives 42.
            Dim key As Integer = 1
            Dim SQL As String = "SELECT MAX(CHIAVE) FROM dt_attr_coman_all"
            Dim DBcommand As OdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            ' On an empty table ExecuteScalar yields DBNull, and VB concatenation with "" turns
            ' that into an empty string, so key keeps its starting value of 1.
            Dim maxkey As String = DBcommand.ExecuteScalar & ""
            If maxkey.Trim <> "" Then
                key = Integer.Parse(maxkey) + 1
            End If

            ' The column list and the VALUES list must stay in the same order: the audit fields
            ' come first (INUSE 0, USERINUSE and PRGINUSE empty, PWDATA the server timestamp,
            ' PWUTENTE the user, PWPROGRAMMA the application, DITTA the logged company, STATO
            ' empty), then the attachment data.
            SQL = "INSERT INTO dt_attr_coman_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            SQL = SQL & "CHIAVE,CHIAVECONTRMANUTEN,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            SQL = SQL & " " & "VALUES(0,'','',"  'sono i dati di sistema
            SQL = SQL & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"  'sono i dati di sistema
            SQL = SQL & "'" & Login.Azienda & "'," & "''," 'la ditta compilata con l'azienda loggata e poi il duplica
            SQL = SQL & key & ","  'la chiave autonumerica
            SQL = SQL & ChiaveContrManuten & ","  'inserisco la chiave del contratto passato come parametro
            SQL = SQL & CodiceDocumento & "," 'codice del documento
            ' Both free-text values go through Utility.ValidateString with the STR_Sql_Compatibile
            ' match type before being placed between quotes.
            SQL = SQL & "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.STR_Sql_Compatibile) & "',"  'descrizione / note
            SQL = SQL & "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.STR_Sql_Compatibile) & "')" 'Tipo di documento

            DBcommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim ris As Integer = DBcommand.ExecuteNonQuery

            ' The insert counts as successful only when exactly one row is affected.
            If ris <> 1 Then Throw New Exception("er_inseriscirigaallegato")

            ' Returns the CHIAVE computed above on success and -1 on failure. Callers pass this
            ' value on as their "key".
            Return key
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function
    'INSERISCE ALLEGATO TRAMITE LA FORM
    Public Function InserisciAllegatoContrManuten(ByVal ChiaveContrManuten As String, ByVal DescrizioneAllegato As String, _
                                                    ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, _
                                                    ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Integer
        ' Entry point for the upload form. It opens the company and archive databases, each with
        ' its own transaction, because saving the file touches both, and it returns the new
        ' attachment key, or 0 when anything fails.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim chiave As Integer = InserisciAllegatoContrManuten(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveContrManuten, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo)
            ' The inner overload returns -1 on failure, and a non-positive key is treated as an
            ' error, so both transactions are rolled back.
            If chiave <= 0 Then Throw New Exception("er_InserisciAllegatoContrManuten")
            ' Commits run only after the inner call reports success. The archive commits
            ' before the company database, as two separate commits.
            DBArchivioTran.Commit()
            ' Clearing each transaction after it commits stops the catch from trying to roll back
            ' work that is already committed if a later step throws.
            DBArchivioTran = Nothing
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBdata.Close()
            DBArchivio.Close()

            Return chiave
        Catch ex As Exception
            ' This catch returns 0, while the inner overload uses -1, so callers test for a value
            ' <= 0 and not for one specific code.
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            If (DBArchivioTran IsNot Nothing) Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
            If (DBArchivio.State <> ConnectionState.Closed) Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Performs an insert within the caller's two transactions: first the file is stored in the
    ''' document archive, then the attachment row pointing at it is written. It returns the
    ''' attachment key, or -1 on failure.
    ''' </summary>
    Public Function InserisciAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                  ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, _
                                                  ByVal ChiaveContrManuten As String, ByVal DescrizioneAllegato As String, _
                                                  ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, _
                                                  ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Integer
        Try

            '----- DOCUMENTALE ----
            Dim Documentale As New FunzioniDocumentale(Login)

            ' Concatenating with "" guards against Nothing. For "C:\doc\rapporto.v1.pdf" the
            ' extension is ".pdf" and the bare name "rapporto.v1.pdf". For "C:\dir.x\file" the
            ' last dot comes before the last backslash, so the extension is empty.
            Dim Nome As String = OriginalUploadedFile & ""
            'Estensione
            Dim Estensione As String = If(Nome.LastIndexOf(".") > Nome.LastIndexOf("\"), Nome.Substring(Nome.LastIndexOf("."), Nome.Length - Nome.LastIndexOf(".")), "")

            'Nome senza percorso
            Dim NomeSenzaPercorso As String = Nome.ToString.Substring(Nome.LastIndexOf("\") + 1)

            ' FileTemporaneo arrives encoded, and Utility.DecryptData turns it into the file path
            ' passed to SalvaFile.
            Dim NomeFIleCompleto As String = Utility.DecryptData(FileTemporaneo)

            ' A blank description is replaced by the default text for the archive document only.
            ' The attachment row below still receives DescrizioneAllegato as it was passed.
            Dim Descrizione = "Allegato Controllo Manutenzione"
            If Not (DescrizioneAllegato Is Nothing OrElse DescrizioneAllegato.Trim = "") Then
                Descrizione = DescrizioneAllegato
            End If

            ' The document is linked to the maintenance check through the "CONTRMANUTENATTREZZO"
            ' reference and ChiaveContrManuten, and its extension is passed without the dot, so
            ' ".pdf" becomes "pdf".
            Dim ID_Documentale As Long = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, NomeSenzaPercorso, NomeFIleCompleto, 0, Descrizione, TipoDocumento & "", _
                                                               NumeroDocumento, "CONTRMANUTENATTREZZO", ChiaveContrManuten, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.Database, 0, "", 0)
            ' An id of 0 from SalvaFile means the file was not stored, so no row is written.
            If ID_Documentale = 0 Then Throw New Exception("er_SalvaFile")

            '---------DATI-----------
            Dim key As Integer = InserisciAllegatoContrManuten_Dati(DBdata, DBdataTran, ChiaveContrManuten, ID_Documentale, DescrizioneAllegato, TipoDocumento, "")

            ' key is the CHIAVE of the inserted row, so a successful call returns it.
            If key <= 0 Then Throw New Exception("er_inserisciallegato")
            Return key

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    '*'*' MODIFICA ALLEGATO TRAMITE LA FORM '*'*'
    Public Function ModificaAllegatoContrManuten(ByVal ChiaveAppuntamento As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        ' Entry point for the edit form. It opens both databases with transactions and commits
        ' them only when the inner update succeeds. DataDocumento is a String here but goes to an
        ' Integer parameter, so it must be a numeric string, or the conversion throws and the
        ' method returns False.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not ModificaAllegatoContrManuten(DBdata, DBdataTran, _
                                  DBArchivio, DBArchivioTran, _
                                  ChiaveAppuntamento, _
                                  ChiaveAllegato, _
                                  ChiaveDocumento, _
                                  DescrizioneAllegato, _
                                  NumeroDocumento, _
                                  DataDocumento, TipoDocumento) Then Throw New Exception("er_ModificaAllegato")

            ' The company database commits before the archive. DBdataTran is cleared right after
            ' its commit so a failure at the archive commit does not try to roll it back.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            If (DBArchivioTran IsNot Nothing) Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
            If (DBArchivio.State <> ConnectionState.Closed) Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates an attachment by passing the company connection and transaction to
    ''' ModificaRigaAllegatoContrManuten, which changes both the row and the archive attributes of
    ''' its document.
    ''' </summary>
    Public Function ModificaAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveAppuntamento As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try

            ' The callee takes ChiaveAllegato before ChiaveAppuntamento, the reverse of this
            ' method's parameter order, so the arguments must stay in this order.
            If Not ModificaRigaAllegatoContrManuten(DBdata, DBdataTran, ChiaveAllegato, ChiaveAppuntamento, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the audit columns, DESCRIZIONE and TIPODOCUMENTO of the row with CHIAVE
    ''' ChiaveAllegato, then updates the attributes of the archive document ChiaveDocumento. Both
    ''' steps run in the same transaction, so if the second fails the caller can roll back the
    ''' first.
    ''' </summary>
    Public Function ModificaRigaAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal ChiaveAppuntamento As Integer, ByVal ChiaveDocumento As Integer, ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean

        Try
            'DOCUMENTALE
            Dim Documentale As New FunzioniDocumentale(Login)

            Dim SQL As String
            '------ SPECIFICO DELLA FINESTRA ------- 
            SQL = "UPDATE dt_attr_coman_all SET"
            SQL = SQL & " PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE='" & Login.Utente & "',"
            SQL = SQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' The description goes through ValidateString while the type only has its quotes
            ' doubled, and both are converted from Nothing to an empty string first.
            SQL = SQL & " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.STR_Sql_Compatibile) & "',"
            SQL = SQL & " TIPODOCUMENTO='" & (Tipo & "").Replace("'", "''") & "'"
            SQL = SQL & " WHERE CHIAVE = " & ChiaveAllegato
            '---------------------------------------

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            Dim result As Integer = DBCommand.ExecuteNonQuery()
            ' Exactly one row must change: an unknown ChiaveAllegato affects 0 rows and fails.
            If result <> 1 Then Throw New Exception("er_modificarigaallegato")

            ' ChiaveDocumento is taken as given, so the caller must pass the CODICEDOCUMENTO of
            ' this same attachment row.
            If Not Documentale.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) Then
                Throw New Exception("er_modificadocumentoallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    'ELIMINA ALLEGATO
    Public Function EliminaAllegatoContrManuten(ByVal Chiave As String) As Boolean
        ' Deletes an attachment and its archive file under two transactions, which are committed
        ' only when the inner delete succeeds.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaAllegatoContrManuten(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave) Then Throw New Exception("er_EliminaAllegatoContrManuten")

            ' DBdataTran is cleared after its commit so that a failure while committing the
            ' archive does not try to roll back the company transaction.
            DBdataTran.Commit()
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            If (DBArchivioTran IsNot Nothing) Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
            If (DBArchivio.State <> ConnectionState.Closed) Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes an attachment within the caller's transactions. The row is read first because its
    ''' CODICEDOCUMENTO is needed to remove the archive file after the row is gone.
    ''' </summary>
    Public Function EliminaAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            ' Chiave is a String converted to the Integer parameter. When no row exists the result
            ' is Nothing and reading its Chiave throws, so the method ends in the catch and
            ' returns False.
            Dim CS As AllegatoContrManuten = RecuperaAllegatoContrManuten(DBdata, DBdataTran, Chiave)
            If CS.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegatoContrManuten")

            Dim ListaWhere As System.Collections.Specialized.StringCollection = New Specialized.StringCollection
            ' Here the key is compared as a quoted literal, so a key of 7 gives "CHIAVE='7'".
            ListaWhere.Add("CHIAVE='" & Chiave & "'")
            Dim ris As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "dt_attr_coman_all", ListaWhere, True)
            ' A result of zero or less from DeleteRecord is treated as a failure to delete.
            If ris <= 0 Then Throw New Exception("er_DeleteRecord")

            ' elimina la riga e poi il documento
            Dim Documentale As FunzioniDocumentale = New FunzioniDocumentale(Login)
            ' The file is removed from the archive only after the row delete has succeeded, and
            ' both changes stay pending until the caller commits.
            If Not Documentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, CS.CodiceDocumento) Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    'MODIFICA LA DESCRIZIONE DELL'ALLEGATO
    Public Function ModificaDescrizioneAllegatoContrManuten(ByVal ChiaveAllegato As Integer, ByVal Descrizione As String) As Boolean
        ' Changes only the description of an attachment, inside a transaction of its own on the
        ' company database.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaDescrizioneAllegatoContrManuten(DBdata, DBdataTran, ChiaveAllegato, Descrizione) Then Throw New Exception("er_ModificaDescrizioneAllegato")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    'MODIFICA LA DESCRIZIONE DELL'ALLEGATO
    Public Function ModificaDescrizioneAllegatoContrManuten(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAllegato As Integer, ByVal Descrizione As String) As Boolean
        Try
            Dim ListaChiavi As New System.Collections.Specialized.StringCollection
            ListaChiavi.Add("CHIAVE=" & ChiaveAllegato)
            ' SetFlag writes Descrizione into DESCRIZIONE for the row matching the key, and any
            ' result other than exactly 1 counts as failure.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_attr_coman_all", Descrizione, "DESCRIZIONE", ListaChiavi) <> 1 Then Throw New Exception("er_modificadescrizioneallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds a RilevazioneAnalisiControlloAttrezzatura from the current element of RigheDati. The
    ''' caller must already have called MoveNext, and because Current is late-bound, the element
    ''' must accept a column name as an index, as a DataRow does. If a column is missing or a value
    ''' cannot be assigned, the error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaRilevazioneAnalisiControlloAttrezzatura(ByVal RigheDati As IEnumerator) As RilevazioneAnalisiControlloAttrezzatura
        Try
            Dim ris As New RilevazioneAnalisiControlloAttrezzatura

            ris.Chiave = RigheDati.Current("CHIAVE")
            ris.ChiaveAnalisi = RigheDati.Current("CHIAVEANALISI")
            ris.ChiaveControllo = RigheDati.Current("CHIAVECONTROLLO")
            ris.ValoreNumerico = RigheDati.Current("VALORENUMERICO")
            ris.ValoreText = RigheDati.Current("VALORETEXT")
            ris.Esito = RigheDati.Current("ESITO")
            ris.Nota = RigheDati.Current("NOTA")
            ris.DataOraCreazione = RigheDati.Current("DATAORACREAZIONE")
            ris.DipendenteCreazione = RigheDati.Current("DIPENDENTECREAZIONE")

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
End Class
