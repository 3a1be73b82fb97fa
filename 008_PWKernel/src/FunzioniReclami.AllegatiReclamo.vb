' Handles the attachments of complaint records, plus the record locks, numbering counters and
' conversation access used around a complaint card. Most operations come in pairs. A public
' overload opens a connection to Login.DBAziendaString, and for inserting and deleting attachments
' a second one to Login.DBArchivioString. It begins a transaction, calls the overload that takes
' the connection and transaction, then commits or rolls back. Attachments are dt_reclami_all rows
' that point at a document stored through FunzioniDocumentale, so inserting saves the file before
' adding the row. Locks on dt_reclami carry the session ID and the program name GestioneReclami,
' and ImpostaModalitaSchedaReclamo uses them to choose between edit and read-only mode.
Imports TelnoVan
Partial Public Class FunzioniReclami

    ''' <summary>
    ''' Builds one SELECT on dt_reclami_all from up to three optional filters, reads every matching
    ''' row through RiempiStrutturaAllegatoReclamo into an ArrayList, and returns Nothing instead of
    ''' a list on any error. Callers must therefore tell a failed read (Nothing) apart from a
    ''' complaint with no attachments (an empty list).
    ''' </summary>
    Public Function RecuperaAllegatiReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, Optional TipiDoc As IEnumerable(Of String) = Nothing, Optional Pubblicazione As FunzioniDocumentale.Pubblicazione = FunzioniDocumentale.Pubblicazione.NonSpecificata) As ArrayList 'listAllegati
        Try
            Dim strSQL As String = "SELECT * FROM dt_reclami_all WHERE " &
                                        " CHIAVERECLAMO=" & KReclamo

            ' Each type code is passed through Utility.ValidateString before being quoted. An
            ' empty but non-Nothing TipiDoc joins to an empty string and gives IN (''), so only
            ' rows with an empty TIPODOCUMENTO match, rather than the filter being skipped.
            If TipiDoc IsNot Nothing Then
                strSQL &= " AND TIPODOCUMENTO IN ('" & String.Join("','", TipiDoc.Select(Function(V) Utility.ValidateString(V, TelnoVan.TelnoVan.MatchType.Caratteristiche))) & "')"
            End If
            ' For an enum, comparing with Nothing means comparing with its zero value. The
            ' an_tipidoc subquery is therefore added only when Pubblicazione holds a non-zero
            ' member.
            If Pubblicazione <> Nothing Then
                strSQL += " AND TIPODOCUMENTO IN (SELECT CODICE FROM an_tipidoc WHERE PUBBLICAZIONE = " & Pubblicazione & ")"
            End If
            If UsaDittaNuovo Then
                ' Rows with no company (null or empty DITTA) stay visible next to the current
                ' company's own rows.
                strSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim com As Odbc.OdbcCommand = Nothing
            ' The transaction is optional here: with none, the query runs on the bare connection,
            ' so the method can also be used outside a write transaction.
            If DBdataTran Is Nothing Then
                com = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                com = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DBRead As Odbc.OdbcDataReader = com.ExecuteReader

            Dim listAllegati As New ArrayList
            While DBRead.Read
                listAllegati.Add(RiempiStrutturaAllegatoReclamo(DBRead))
            End While
            DBRead.Close()

            Return listAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Standalone entry point. It opens the company and archive databases, each with its own
    ''' transaction, so the file save and the attachment row either both commit or both roll back as
    ''' far as two separate transactions allow.
    ''' </summary>
    Public Function InserisciAllegatoReclamo(ByVal KReclamo As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal Auto As Boolean) As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Dim ConnessioneDocumentale As New Odbc.OdbcConnection
        Dim TranDocumentale As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            ConnessioneDocumentale.ConnectionString = Login.DBArchivioString
            ConnessioneDocumentale.Open()
            TranDocumentale = ConnessioneDocumentale.BeginTransaction

            ' The inner overload logs its own errors and returns False. Turning that into an
            ' exception sends control to the Catch, which rolls back both transactions.
            If InserisciAllegatoReclamo(Connessione, Tran, ConnessioneDocumentale, TranDocumentale, KReclamo, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, OriginalUploadedFile, FileTemporaneo, Auto) = False Then Throw New Exception("er_InserisciAllegatoReclamo")

            Tran.Commit()
            ' Clearing Tran after its commit keeps the Catch from calling Rollback on an already
            ' committed transaction if the archive commit then throws.
            Tran = Nothing
            TranDocumentale.Commit()
            Connessione.Close()
            ConnessioneDocumentale.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            If TranDocumentale IsNot Nothing Then TranDocumentale.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneDocumentale.State <> ConnectionState.Closed Then ConnessioneDocumentale.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks that the complaint exists, works out the display file name and extension, and stores
    ''' the file through FunzioniDocumentale.SalvaFile tagged "RECL" with the complaint key. It then
    ''' inserts the linking dt_reclami_all row with the returned document key. All of this uses the
    ''' caller's two transactions, and any failure is logged and returned as False without rolling
    ''' back.
    ''' </summary>
    Public Function InserisciAllegatoReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String, ByVal Auto As Boolean) As Boolean
        Dim ChiaveDocumento As Long

        Try
            Dim Reclamo = RecuperaReclamo(DBdata, DBdataTran, KReclamo)

            ' A key of zero or less from RecuperaReclamo is treated as "complaint not found".
            If Reclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamo)

            Dim FunzDocumentale As New FunzioniDocumentale(Login)

            ' Appending "" turns Nothing into an empty string.
            Dim OriginalFile As String = OriginalUploadedFile & ""
            ' Estensione keeps the dot. For "C:\doc\report.pdf" it is ".pdf", and fileName is
            ' "report.pdf". A name with no dot after the last backslash gets an empty extension.
            Dim Estensione As String = If(OriginalFile.LastIndexOf(".") > OriginalFile.LastIndexOf("\"), OriginalFile.Substring(OriginalFile.LastIndexOf("."), OriginalFile.Length - OriginalFile.LastIndexOf(".")), "")
            ' With no backslash, LastIndexOf returns -1, so Substring(0) keeps the whole string;
            ' "report.pdf" stays "report.pdf".
            Dim fileName As String = OriginalFile.ToString.Substring(OriginalFile.LastIndexOf("\") + 1)
            ' FileTemporaneo arrives encrypted; only its decrypted value is handed to SalvaFile,
            ' next to the display name fileName.
            Dim DecryptedFileNameDoc = Utility.DecryptData(FileTemporaneo)

            Dim Descrizione = "Allegato Reclamo"
            If (DescrizioneAllegato & "").Trim <> "" Then Descrizione = DescrizioneAllegato

            ' The extension is passed without its dot, so ".pdf" becomes "pdf", and an
            ' extensionless name passes an empty string.
            ChiaveDocumento = FunzDocumentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, fileName, DecryptedFileNameDoc, 0, Descrizione, TipoDocumento & "", NumeroDocumento, "RECL", Reclamo.Chiave, Login.Utente, 0, Estensione.Replace(".", ""), DataDocumento, FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' SalvaFile signals failure with a zero key, which stops the method before any
            ' attachment row is written.
            If ChiaveDocumento = 0 Then Throw New Exception("er_SalvaFile")

            ' CInt narrows the Long document key; a key beyond Integer range raises an overflow
            ' exception, which is logged and returned as False.
            If Not InserisciAllegatoReclamo(DBdata, DBdataTran, Reclamo.Chiave, CInt(ChiaveDocumento), DescrizioneAllegato, TipoDocumento, Auto) Then Throw New Exception("er_inserisciallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one dt_reclami_all row linking an already stored document to the complaint. Only the
    ''' description and type code go through ValidateString; the other text values come from Login.
    ''' The command is always enlisted in DBdataTran, so a transaction must be supplied.
    ''' </summary>
    Public Function InserisciAllegatoReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String, ByVal Auto As Boolean) As Boolean
        Try
            Dim strSQL As String = "INSERT INTO dt_reclami_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVERECLAMO,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO,AUTO,DITTAORIGINE)"
            ' New rows start with INUSE 0 and an empty PRGINUSE, while USERINUSE already holds the
            ' session ID.
            strSQL &= " VALUES(0,'" & Login.SessionID & "','',"
            strSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            strSQL &= "'',"
            If UsaDittaNuovo Then
                strSQL &= "'" & Login.Azienda & "',"
            Else
                strSQL &= "'',"
            End If
            strSQL &= KReclamo & ","
            strSQL &= CodiceDocumento & ","
            strSQL &= "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.Caratteristiche) & "',"
            strSQL &= "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Caratteristiche) & "',"
            strSQL &= Utility.Convert_BooleanToInt(Auto) & ",'" & Login.Azienda & "')"

            Dim com As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim Ris As Integer = com.ExecuteNonQuery

            ' Any count other than exactly one inserted row counts as failure.
            If Ris <> 1 Then Throw New Exception("er_inserisciallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the edit in a single company-database transaction. The inner overload touches the
    ''' document attributes only through DBdata, so no archive connection is opened.
    ''' </summary>
    Public Function ModificaAllegatoReclamo(ByVal KReclamo As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            If ModificaAllegatoReclamo(Connessione, Tran, KReclamo, ChiaveAllegato, ChiaveDocumento, DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) = False Then Throw New Exception("er_ModificaAllegatoReclamo")

            Tran.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the attachment row's description, type and audit fields, then updates the linked
    ''' document's attributes in the same transaction. It returns False if either step fails,
    ''' leaving the rollback to the caller.
    ''' </summary>
    Public Function ModificaAllegatoReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Try
            Dim Reclamo = RecuperaReclamo(DBdata, DBdataTran, KReclamo)

            If Reclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamo)

            Dim FunzDocumentale As New FunzioniDocumentale(Login)

            Dim strSQL As String = "UPDATE dt_reclami_all SET"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(DescrizioneAllegato & "", TelnoVan.TelnoVan.MatchType.Caratteristiche) & "',"
            strSQL &= " TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.Caratteristiche) & "'"
            strSQL &= " WHERE CHIAVE = " & ChiaveAllegato
            If Reclamo.Chiave <> 0 Then
                strSQL &= " AND CHIAVERECLAMO  = " & KReclamo
            End If

            If UsaDittaNuovo Then
                strSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim com As New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim Ris As Integer = com.ExecuteNonQuery

            ' Zero rows means the attachment key does not exist, or belongs to another complaint
            ' or another company under the DITTA filter.
            If Ris <> 1 Then Throw New Exception("er_modificaallegato")

            ' NumeroDocumento and DataDocumento are stored only on the document, never on
            ' dt_reclami_all. A failure here lets the wrapper roll back the row update made just
            ' above.
            If Not FunzDocumentale.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, TipoDocumento, NumeroDocumento, DataDocumento, DescrizioneAllegato, "", 0) Then
                Throw New Exception("er_modificadocumentoallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone delete. It opens both databases with their own transactions because removing the
    ''' archived file may touch the archive as well as the company database.
    ''' </summary>
    Public Function EliminaAllegatoReclamo(ByVal Chiave As String, ByVal EliminaFileArch As Boolean) As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Dim ConnessioneDocumentale As New Odbc.OdbcConnection
        Dim TranDocumentale As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            ConnessioneDocumentale.ConnectionString = Login.DBArchivioString
            ConnessioneDocumentale.Open()
            TranDocumentale = ConnessioneDocumentale.BeginTransaction

            If EliminaAllegatoReclamo(Connessione, Tran, ConnessioneDocumentale, TranDocumentale, Chiave, EliminaFileArch) = False Then Throw New Exception("er_EliminaAllegato")

            Tran.Commit()
            Tran = Nothing
            TranDocumentale.Commit()
            Connessione.Close()
            ConnessioneDocumentale.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            If TranDocumentale IsNot Nothing Then TranDocumentale.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneDocumentale.State <> ConnectionState.Closed Then ConnessioneDocumentale.Close()
        End Try
    End Function

    ''' <summary>
    ''' The attachment is read first so that its CodiceDocumento is still known after the row is
    ''' deleted. CInt(Chiave) and the existence check sit before the Try, so a non-numeric key or a
    ''' missing attachment raises an exception to the caller instead of returning False; the
    ''' wrapper's Catch then logs it and rolls back.
    ''' </summary>
    Public Function EliminaAllegatoReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal Chiave As String, ByVal EliminaFileArch As Boolean) As Boolean
        Dim AllegatoReclamo = RecuperaAllegatoReclamo(DBdata, DBdataTran, CInt(Chiave))
        If AllegatoReclamo.Chiave <= 0 Then Throw New Exception("er_Allegato_" & Chiave)
        Try
            Dim strWClause As New Collections.Specialized.StringCollection

            strWClause.Add("CHIAVE=" & Chiave)

            If UsaDittaNuovo Then
                strWClause.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If

            ' A result of zero or less from DeleteRecord counts as failure, so deleting a key that
            ' is already gone fails the whole operation.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_reclami_all", strWClause, True) <= 0 Then Throw New Exception("er_delete_dt_reclami_all_" & Chiave)

            ' When EliminaFileArch is False, only the link row goes and the stored document is
            ' left in the archive.
            If EliminaFileArch Then
                Dim FunzDocumentale As New FunzioniDocumentale(Login)
                If Not FunzDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatoReclamo.CodiceDocumento) Then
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
    ''' Standalone lock of one complaint record, committed in its own company-database transaction.
    ''' </summary>
    Public Function BloccaRecordReclamo(ByVal KReclamo As Integer) As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            If BloccaRecordReclamo(Connessione, Tran, KReclamo) = False Then Throw New Exception("er_BloccaRecordReclamo")

            Tran.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reads the current lock on the dt_reclami row and writes a lock with this session ID and
    ''' "GestioneReclami" only if none exists. If the row is already locked, by this session or
    ''' another, it returns True without changing anything, so True does not mean this session owns
    ''' the lock.
    ''' </summary>
    Public Function BloccaRecordReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer) As Boolean
        Try
            Dim wcClause As New Collections.Specialized.StringCollection
            With wcClause
                .Add("CHIAVE=" & KReclamo)
                If UsaDittaNuovo Then
                    .Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                End If
            End With
            'blocca il record in questione
            Dim myLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, wcClause, "dt_reclami", UsaDittaNuovo)

            If myLock.isLock = False Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_reclami", wcClause, True, Login.SessionID, "GestioneReclami", UsaDittaNuovo) Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Standalone unlock. The default SessionID value "SessionID" stands for the current session.
    ''' </summary>
    Public Function SbloccaRecordReclamo(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            If SbloccaRecordReclamo(Connessione, Tran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordReclamo")

            Tran.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds a filter over dt_reclami lock holders and calls Utility.DBRecordLock with False,
    ''' where BloccaRecordReclamo passes True. There is no CHIAVE condition, so every complaint
    ''' locked by the chosen holder(s) through this module is released together.
    ''' </summary>
    Public Function SbloccaRecordReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim wcClause As New Collections.Specialized.StringCollection
            If SbloccaInteroLogin Then
                ' Whole-login mode matches any USERINUSE value that begins with Login.IDLogin, so
                ' locks held by all of that login's sessions are released.
                wcClause.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the "use my own session" sentinel; any other value is
                ' validated and used as the session to release.
                If SessionID = "SessionID" Then
                    wcClause.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    wcClause.Add("USERINUSE='" & Utility.ValidateString(SessionID, TelnoVan.TelnoVan.MatchType.Caratteristiche) & "'")
                End If
            End If
            ' Limiting to PRGINUSE 'GestioneReclami' matches the program name written by
            ' BloccaRecordReclamo, so locks taken by other modules are left alone.
            wcClause.Add("PRGINUSE='GestioneReclami'")
            If UsaDittaNuovo Then
                wcClause.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_reclami", wcClause, False, "SessionID", "GestioneReclami", UsaDittaNuovo) Then Throw New Exception("er_DBRecordLock")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone version of the mode decision. On any error it rolls back and returns Nothing,
    ''' which for this enum is its zero value. RecordLock is still filled by the inner call when it
    ''' gets that far.
    ''' </summary>
    Public Function ImpostaModalitaSchedaReclamo(ByVal KReclamo As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction()

            Dim Ris = ImpostaModalitaSchedaReclamo(Connessione, Tran, KReclamo, RecordLock, ModalitaDaImpostare)
            Tran.Commit()
            Connessione.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return Nothing
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses the card mode from the lock state and the requested mode, and may lock or unlock on
    ''' the way. Locked by this session: "visualizza" unlocks and gives Consultazione, or Modifica
    ''' if the unlock fails; any other request keeps Modifica. Locked by another session: always
    ''' Consultazione. Not locked: "modifica" locks and gives Modifica, or Consultazione if locking
    ''' fails; anything else, including "", gives Consultazione. A Nothing ModalitaDaImpostare makes
    ''' ToLower throw, and the method then returns Nothing.
    ''' </summary>
    Public Function ImpostaModalitaSchedaReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            Dim ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.None

            Dim wcClause As New Collections.Specialized.StringCollection
            wcClause.Add("CHIAVE=" & KReclamo)
            If UsaDittaNuovo Then
                wcClause.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If
            ' RecordLock is ByRef, so the caller receives the lock state read here, as it was
            ' before any lock or unlock below.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, wcClause, "dt_reclami", UsaDittaNuovo)
            If RecordLock.isLock Then
                If RecordLock.UserCode = Login.SessionID Then

                    If ModalitaDaImpostare.ToLower = "visualizza" Then

                        ' This unlock is by session rather than by key, so it also releases every
                        ' other complaint this session holds under GestioneReclami.
                        If SbloccaRecordReclamo(DBdata, DBdataTran, False) Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Consultazione
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If

                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Consultazione
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'blocca
                    If BloccaRecordReclamo(DBdata, DBdataTran, KReclamo) Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Consultazione
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Consultazione
                End If

            End If
            Return ModalitaScheda
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone counter update in its own company-database transaction.
    ''' </summary>
    Public Function SettaContatoreNumeroReclamo(ByVal NumeroReclamo As String, ByVal AnnoContatore As Integer, listConfNumDoc As ArrayList) As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            If SettaContatoreNumeroReclamo(Connessione, Tran, NumeroReclamo, AnnoContatore, listConfNumDoc) = False Then Throw New Exception("er_SettaContatoreNumeroFatturaVendita")

            Tran.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Hands the number, year and numbering configuration list to
    ''' FunzioniPegasoWeb.SettaContatoreNumeroDoc inside the caller's transaction, turning its False
    ''' into a logged False.
    ''' </summary>
    Public Function SettaContatoreNumeroReclamo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroReclamo As String, ByVal AnnoContatore As Integer, listConfNumDoc As ArrayList) As Boolean
        Try
            Dim FunzDocumento As New FunzioniPegasoWeb(Login)

            If Not FunzDocumento.SettaContatoreNumeroDoc(DBdata, DBdataTran, NumeroReclamo, AnnoContatore, listConfNumDoc) Then Throw New Exception("er_SettaContatoreNumeroDoc")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim Connessione As New Odbc.OdbcConnection
        Dim Tran As Odbc.OdbcTransaction = Nothing
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()
            Tran = Connessione.BeginTransaction

            If SbloccaContatore(Connessione, Tran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatore")

            Tran.Commit()
            Connessione.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Tran IsNot Nothing Then Tran.Rollback()
            Return False
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
    ''' <summary>
    ''' DBdata and DBdataTran are not passed on. FunzioniPegasoWeb.SbloccaContatore is called
    ''' without a connection, so its work is not part of the transaction the wrapper commits or
    ''' rolls back.
    ''' </summary>
    Public Function SbloccaContatore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)

            If Not FunzioniPW.SbloccaContatore(SbloccaInteroLogin, SessionID, "") Then Throw New Exception("er_SbloccaContatore")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies one reader row into an AccessoConversazione. A null DATAULTMOD leaves DataUltMod at
    ''' its default, while a null in any other column raises an error, which is logged and returned
    ''' as Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAccessoConversazione(ByRef DBRead As Odbc.OdbcDataReader) As AccessoConversazione
        Try
            Dim Accesso As New AccessoConversazione

            Accesso.KReclamo = DBRead("CHIAVERECLAMO")
            Accesso.KConv = DBRead("KCONV")
            Accesso.CodUtente = DBRead("UTENTE")
            If Not DBRead("DATAULTMOD") Is DBNull.Value Then
                Accesso.DataUltMod = DBRead("DATAULTMOD")
            End If
            Accesso.DittaOrigine = DBRead("DITTAORIGINE")

            Return Accesso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Read-only lookup: it opens the company database without a transaction, passes Nothing as the
    ''' transaction to the connection overload, and returns its result through the function name.
    ''' Any error is logged and returned as Nothing.
    ''' </summary>
    Public Function RecuperaAccessoConversazione(ByVal KConversazione As Integer, ByVal Kreclamo As Integer, ByVal Utente As String) As AccessoConversazione
        Dim Connessione As New Odbc.OdbcConnection

        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            RecuperaAccessoConversazione = RecuperaAccessoConversazione(Connessione, Nothing, KConversazione, Kreclamo, Utente)

            Connessione.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function
End Class
