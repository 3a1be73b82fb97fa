' Manages three kinds of job data: attachment rows in dt_commes_all together with their documents,
' the per-job cost-analysis summary rows in cyvinor_riepanalisicosti, and the release of job
' counters in pw_contatori. Most operations come in pairs. A public wrapper opens a connection to
' the company database, and for attachments also to the archive database, begins transactions,
' calls the overload that takes connections and transactions, then commits or rolls back. The
' overloads do the work and signal failure by logging and returning False or Nothing rather than
' throwing. The summary functions work as an upsert: they read the current row, then insert when
' its codeCommessa is empty and update otherwise. RichRiepAnalisiCosti uses this to mark a job as
' waiting, and SettaRiepAnalisiCosti uses it to record the processing outcome.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports Ionic.Zip
Imports System.Web
Imports System.IO
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter

Imports PWImportExportManager
Imports FileManager
Imports FileManager.PWImportExport

Imports PWOfficeManager
Imports PWOffice = PWOfficeManager

Imports PWStylizationManager

Imports PWPasswordManager
Imports PWPasswordManager.funzioniGlobali.gestorePassword.CryptManager
Imports PWPasswordManager.funzioniGlobali.gestorePassword.AccessoDB
Imports PWPasswordManager.funzioniGlobali.gestorePassword.Stazione
Imports PWPasswordManager.PasswordManagerStrutture
Imports PWPasswordManager.PasswordManagerStrutture.passwordEvoluto
Imports PWPasswordManager.PasswordManager


Partial Public Class FunzioniCommessa
    ''Inserisce la linea dell'allegato 
    Public Function InserisciRigaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                          ByVal Chiave As Integer,
                                          ByVal ChiaveCommessa As String,
                                          ByVal CodiceDocumento As Integer,
                                          ByVal DescrizioneAllegato As String,
                                          ByVal TipoDocumento As String) As Boolean
        ' Inserts one attachment row inside the caller's connection and transaction and never
        ' commits, so the caller decides whether it survives together with its other writes. The
        ' row gets PWDATA, PWUTENTE, PWPROGRAMMA and DITTA from Login, a blank STATO, INUSE 0 and
        ' empty USERINUSE and PRGINUSE. It returns True only when exactly one row was inserted;
        ' any other count or any error is logged and becomes False.
        Try
            Dim strSQL As String

            strSQL = "INSERT INTO dt_commes_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,COMMESSA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            ' Only COMMESSA is bound as a parameter; Chiave and CodiceDocumento are concatenated
            ' as integers, and the two text fields pass through Utility.ValidateString with
            ' MatchType.SQL before being quoted.
            strSQL &= " VALUES(0,'','', CURRENT_TIMESTAMP," _
            & "'" & Login.Utente & "'," _
            & "'" & Login.ApplicazioneDelTab & "'," _
            & "'" & Login.Azienda & "'," _
            & "''," _
            & Chiave & "," _
            & "?," _
            & CodiceDocumento & "," _
            & "'" & Utility.ValidateString(DescrizioneAllegato, MatchType.SQL) & "'," _
            & "'" & Utility.ValidateString(TipoDocumento, MatchType.SQL) & "'" _
            & ")"

            Dim cmdTestata As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds parameters by the position of each question mark, not by name, so
            ' "@COMMESSA" is only a label; a Nothing job key is sent as an empty string.
            cmdTestata.Parameters.AddWithValue("@COMMESSA", If(ChiaveCommessa, ""))
            If cmdTestata.ExecuteNonQuery <> 1 Then Throw New Exception("er_inseriscirigaallegato")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''Modifica allegato
    Public Function ModificaAllegato(ByVal ChiaveCommessa As String,
                                     ByVal ChiaveAllegato As Integer,
                                     ByVal ChiaveDocumento As Integer,
                                     ByVal DescrizioneAllegato As String,
                                     ByVal NumeroDocumento As String,
                                     ByVal DataDocumento As String,
                                     ByVal TipoDocumento As String
                                    ) As Boolean

        ' Opens the company database and the archive database, each with its own transaction, and
        ' runs the overload against both; success commits both, while any failure rolls back
        ' whichever transaction is still pending and returns False.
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

            ' DataDocumento arrives as text and is converted with CInt here; a non-numeric value
            ' throws InvalidCastException, which the Catch turns into a rollback and False.
            Dim result As Boolean = ModificaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran,
                                                     ChiaveCommessa,
                                                     ChiaveAllegato,
                                                     ChiaveDocumento,
                                                     DescrizioneAllegato,
                                                     NumeroDocumento,
                                                     CInt(DataDocumento),
                                                     TipoDocumento)

            If result = False Then Throw New Exception("er_ModificaAllegatoPratica")

            DBdataTran.Commit()
            ' Clearing DBdataTran right after its commit stops the Catch from calling Rollback on
            ' an already committed transaction if the archive commit that follows fails; in that
            ' case only the archive transaction is rolled back.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return result

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            ' Closes whichever connection an exception left open; on the success path both were
            ' already closed, and this check does nothing.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try

    End Function

    Public Function ModificaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveCommessa As String, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal TipoDocumento As String) As Boolean
        Try
            ' The job header must exist. RecuperaTestataCommessa is queried inside the same
            ' transaction, and an empty or missing Codice aborts before the attachment row is
            ' touched.
            If If(RecuperaTestataCommessa(DBdata, DBdataTran, ChiaveCommessa, False).Codice, "") = "" Then
                Throw New Exception("er_TestataCommessa_" & ChiaveCommessa)
            End If

            ''modifica allegato sul database commessa
            If ModificaRigaAllegato(DBdata, DBdataTran, ChiaveAllegato, ChiaveCommessa, ChiaveDocumento, DescrizioneAllegato, TipoDocumento, NumeroDocumento, DataDocumento) = False Then
                Throw New Exception("er_modificaallegato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''Modifica la linea dell'allegato 
    Public Function ModificaRigaAllegato(ByRef DBdata As OdbcConnection,
                                          ByRef DBdataTran As OdbcTransaction,
                                          ByVal ChiaveAllegato As Integer,
                                          ByVal ChiaveCommessa As String,
                                          ByVal ChiaveDocumento As Integer,
                                          ByVal Descrizione As String,
                                          ByVal Tipo As String,
                                          ByVal Numero As String,
                                          ByVal Data As Integer) As Boolean

        ' Changes only DESCRIZIONE and TIPODOCUMENTO of the attachment row, plus the audit
        ' columns, then copies type, number, date and description onto the document through
        ' FunzioniDocumentale. The row update runs in the caller's transaction, while the document
        ' call receives no connection or transaction from this method. Number and date go only to
        ' the document, never to dt_commes_all.
        Try
            Dim strSQL As String

            strSQL = "UPDATE dt_commes_all SET"
            strSQL += " PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " PWUTENTE='" & Login.Utente & "',"
            strSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL += " DESCRIZIONE=?,"
            strSQL += " TIPODOCUMENTO=?"

            strSQL += " WHERE CHIAVE = " & ChiaveAllegato

            Dim cmdTestata As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' The two AddWithValue calls fill the question marks in order, description first and
            ' type second; adding or moving a placeholder requires keeping this order in step.
            cmdTestata.Parameters.AddWithValue("@DESCRIZIONE", If(Descrizione, ""))
            cmdTestata.Parameters.AddWithValue("@TIPODOCUMENTO", If(Tipo, ""))
            ' Exactly one row must match CHIAVE. Zero rows (an unknown key) or several rows throw
            ' with the key in the message, so in that case the document attributes are left
            ' unchanged.
            If cmdTestata.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaAllegato_" & ChiaveAllegato)
            End If

            Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
            'modifica dati sul documentale
            If FunzioniDocumentale.ModificaAttributiFile(ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) = False Then
                Throw New Exception("er_ModificaAttributiFile_" & ChiaveDocumento)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''Cancella l'allegato
    Public Function EliminaAllegato(ByVal Chiave As String) As Boolean
        ' Uses the same two-database transaction pattern as ModificaAllegato; here the archive
        ' connection and transaction are passed on to the document deletion as well.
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

            Dim result As Boolean = EliminaAllegato(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Chiave)
            If result = False Then Throw New Exception("er_EliminaAllegato")

            DBdataTran.Commit()
            ' As in ModificaAllegato, the committed company transaction is set to Nothing so that
            ' a failing archive commit leads the Catch to roll back only the archive transaction.
            DBdataTran = Nothing
            DBArchivioTran.Commit()
            DBdata.Close()
            DBArchivio.Close()

            Return result

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            If DBArchivioTran IsNot Nothing Then
                DBArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If

            If DBArchivio.State <> ConnectionState.Closed Then
                DBArchivio.Close()
            End If
        End Try
    End Function

    ''Cancella l'allegato
    Public Function EliminaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            ' Chiave is text converted with CInt, so a non-numeric key throws and yields False.
            ' When RecuperaAllegato returns no row with a positive Chiave, nothing is deleted and
            ' the method still returns True, so deleting an attachment that is already gone is not
            ' an error.
            Dim rigaAllegato As AllegatoCommessa = RecuperaAllegato(DBdata, DBdataTran, CInt(Chiave))
            If rigaAllegato.Chiave > 0 Then

                Dim stringaSQL As StringCollection = New StringCollection
                ' The condition uses the key string as received; for example "42" gives CHIAVE=42
                ' on dt_commes_all.
                stringaSQL.Add("CHIAVE=" & Chiave)

                ' Zero or fewer deleted rows counts as failure. If EliminaFile fails afterwards,
                ' the exception makes the wrapper roll back this deletion too.
                If Utility.DeleteRecord(DBdata, DBdataTran, "dt_commes_all", stringaSQL, True) <= 0 Then Throw New Exception("er_delete_dt_commes_all_" & Chiave)

                Dim FunzioniDocumentale As New FunzioniDocumentale(Login)
                ' Uses the CodiceDocumento read from the row before it was deleted, and passes
                ' both connections and their transactions so the document removal belongs to the
                ' same units of work.
                If FunzioniDocumentale.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, rigaAllegato.CodiceDocumento) = False Then
                    Throw New Exception("er_EliminaFile")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''Riempie la struttura del riepilogo analisi costi dalla riga corrente
    Private Function RiempiStrutturaRiepAnalisiCosti(ByVal RigheDati As IEnumerator) As RiepAnalisiCosti
        Try
            ' Builds one summary from the row the enumerator currently points at, so the caller
            ' must already have called MoveNext. Current is typed Object, so each lookup by column
            ' name is late bound to the row's indexer. CDate, CStr or CType on a DBNull column
            ' throws; the error is logged and Nothing is returned for that row.
            Return New RiepAnalisiCosti With {
                .tipoAnalisi = CType(RigheDati.Current("TIPOANALISI"), TipoRiepAnalisiCosti),
                .codeCommessa = CStr(RigheDati.Current("CODECOMMESSA")),
                .dataRicCosti = CDate(RigheDati.Current("DATARICCOSTI")),
                .paraRicCosti = CStr(RigheDati.Current("PARARICCOSTI")),
                .dataRichElab = CDate(RigheDati.Current("DATARICHELAB")),
                .userRichElab = CStr(RigheDati.Current("USERRICHELAB")),
                .statoElab = CType(RigheDati.Current("STATOELAB"), FunzioniPegasoWeb.jobsState),
                .risultato = CStr(RigheDati.Current("RISULTATO"))
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''Recupera il riepilogo analisi costi della commessa
    Public Function recuperaRiepAnalisiCosti(ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String) As RiepAnalisiCosti
        ' Opens its own company connection without a transaction for this read and closes it
        ' afterwards; errors are logged and give Nothing.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim result As RiepAnalisiCosti
            Dim DBdataTran As OdbcTransaction = Nothing
            result = recuperaRiepAnalisiCosti(DBdata, DBdataTran, tipoAnalisi, codeCommessa)

            DBdata.Close()

            Return result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is left
    ''' open for the caller to close.
    ''' </summary>
    Public Function recuperaRiepAnalisiCosti(ByRef DBdata As OdbcConnection, ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String) As RiepAnalisiCosti
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return recuperaRiepAnalisiCosti(DBdata, DBdataTran, tipoAnalisi, codeCommessa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function recuperaRiepAnalisiCosti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String) As RiepAnalisiCosti
        Try
            Dim riepilogo As RiepAnalisiCosti
            riepilogo = Nothing

            ' Matches rows of the current company as well as rows whose DITTA is empty or NULL, so
            ' those shared rows are seen by every company. TIPOANALISI is concatenated as its
            ' integer value, and the job code is the one bound parameter.
            Dim strSQL As String = "SELECT * FROM cyvinor_riepanalisicosti WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"
            strSQL += " AND TIPOANALISI=" & CInt(tipoAnalisi)
            strSQL += " AND CODECOMMESSA=?"

            Dim cmdDati As OdbcCommand = Nothing
            ' A command on a connection with a pending ODBC transaction must be enlisted in that
            ' transaction, so the transaction is attached whenever one is supplied and omitted
            ' otherwise.
            If DBdataTran Is Nothing Then
                cmdDati = New OdbcCommand(strSQL, DBdata)
            Else
                cmdDati = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdDati.Parameters.AddWithValue("@CODECOMMESSA", If(codeCommessa, ""))

            Dim adapter As OdbcDataAdapter = New OdbcDataAdapter(cmdDati)
            Dim tabella As DataTable = New DataTable
            adapter.Fill(tabella)

            Dim RigheDati As IEnumerator = tabella.Rows.GetEnumerator
            ' Each matching row overwrites riepilogo. With several matches, for example one
            ' company row and one blank-DITTA row, the last row the query returns wins, and the
            ' query has no ORDER BY. With no match the result stays Nothing, and the callers here
            ' test codeCommessa for empty to choose between insert and update.
            While RigheDati.MoveNext
                riepilogo = RiempiStrutturaRiepAnalisiCosti(RigheDati)
            End While

            Return riepilogo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''Richiede l'elaborazione del riepilogo analisi costi
    Public Function RichRiepAnalisiCosti(ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String, ByVal paraRicCosti As String) As Boolean
        ' Runs the request in its own company transaction; it commits on success, and rolls back
        ' and returns False on any failure.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If RichRiepAnalisiCosti(DBdata, DBdataTran, tipoAnalisi, codeCommessa, paraRicCosti) = False Then
                Throw New Exception("er_AggRiepAnalCostiCommessa_" & codeCommessa)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RichRiepAnalisiCosti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String, ByVal paraRicCosti As String) As Boolean
        Try
            ' Marks the job's summary of this type as waiting. When no row exists one is inserted,
            ' otherwise the existing row is overwritten. Either way DATARICCOSTI is reset to
            ' Date.MinValue, the result text is cleared, the state becomes jobsState.inAttesa, the
            ' request time and user become now and the current user, and paraRicCosti is stored as
            ' given.
            If If(recuperaRiepAnalisiCosti(DBdata, DBdataTran, tipoAnalisi, codeCommessa).codeCommessa, "").Trim = "" Then
                If inserisciRiepAnalCostiCommessa(DBdata, DBdataTran, tipoAnalisi, codeCommessa, Date.MinValue, paraRicCosti, Date.Now, Login.Utente, FunzioniPegasoWeb.jobsState.inAttesa, "") = False Then
                    Throw New Exception("er_inserisciRiepAnalCostiCommessa_" & codeCommessa)
                End If
            Else
                If modificaRiepAnalCostiCommessa(DBdata, DBdataTran, tipoAnalisi, codeCommessa, Date.MinValue, paraRicCosti, Date.Now, Login.Utente, FunzioniPegasoWeb.jobsState.inAttesa, "") = False Then
                    Throw New Exception("er_modificaRiepAnalCostiCommessa_" & codeCommessa)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''Imposta lo stato dell'elaborazione del riepilogo analisi costi
    Public Function SettaRiepAnalisiCosti(ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String, ByVal statoElab As FunzioniPegasoWeb.jobsState, ByVal risultato As String) As Boolean
        ' Records the processing outcome in its own company transaction, following the same
        ' commit-or-rollback pattern as RichRiepAnalisiCosti.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If SettaRiepAnalisiCosti(DBdata, DBdataTran, tipoAnalisi, codeCommessa, statoElab, risultato) = False Then
                Throw New Exception("er_SettaRiepAnalCostiCommessa_" & codeCommessa)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function SettaRiepAnalisiCosti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String, ByVal statoElab As FunzioniPegasoWeb.jobsState, ByVal risultato As String) As Boolean
        Try
            ' Sets DATARICCOSTI to the current time and stores the given state and result. For an
            ' existing row, the request parameters, request time and requesting user are carried
            ' over from the row just read, so the details of an earlier request are kept. With no
            ' row, a new one is inserted with empty parameters and the current user and time as
            ' requester.
            Dim riepilogo As RiepAnalisiCosti = recuperaRiepAnalisiCosti(DBdata, DBdataTran, tipoAnalisi, codeCommessa)
            If If(riepilogo.codeCommessa, "").Trim = "" Then
                If inserisciRiepAnalCostiCommessa(DBdata, DBdataTran, tipoAnalisi, codeCommessa, Date.Now, "", Date.Now, Login.Utente, statoElab, risultato) = False Then
                    Throw New Exception("er_inserisciRiepAnalCostiCommessa_" & codeCommessa)
                End If
            Else
                If modificaRiepAnalCostiCommessa(DBdata, DBdataTran, tipoAnalisi, codeCommessa, Date.Now, riepilogo.paraRicCosti, riepilogo.dataRichElab, riepilogo.userRichElab, statoElab, risultato) = False Then
                    Throw New Exception("er_modificaRiepAnalCostiCommessa_" & codeCommessa)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Private Function inserisciRiepAnalCostiCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String, ByVal dataRicCosti As Date, ByVal paraRicCosti As String, ByVal dataRichElab As Date, ByVal userRichElab As String, ByVal statoElab As FunzioniPegasoWeb.jobsState, ByVal risultato As String) As Boolean
        Try
            ' Inserts one summary row in the caller's transaction. Dates are written as text in
            ' the invariant "yyyy-MM-dd HH:mm:ss" form so the literal does not depend on the
            ' server culture. Text fields replace Nothing with empty and pass through
            ' Utility.ValidateString. Exactly one inserted row is required.
            Dim strSQL As String = "INSERT INTO cyvinor_riepanalisicosti (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,TIPOANALISI,CODECOMMESSA,"
            strSQL += "DATARICCOSTI,PARARICCOSTI,DATARICHELAB,USERRICHELAB,STATOELAB,RISULTATO)"
            strSQL += " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            strSQL += CInt(tipoAnalisi) & ","
            ' This is the only placeholder in the statement, filled by the single AddWithValue
            ' below.
            strSQL += "?,"
            strSQL += "'" & dataRicCosti.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL += "'" & Utility.ValidateString(If(paraRicCosti, ""), MatchType.SQL) & "',"
            strSQL += "'" & dataRichElab.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL += "'" & Utility.ValidateString(If(userRichElab, ""), MatchType.SQL) & "',"
            strSQL += CInt(statoElab) & ","
            strSQL += "'" & Utility.ValidateString(If(risultato, ""), MatchType.SQL) & "')"

            Dim cmdRiep As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdRiep.Parameters.AddWithValue("@CODECOMMESSA", If(codeCommessa, ""))
            If cmdRiep.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_cyvinor_riepanalisicosti_" & codeCommessa)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Private Function modificaRiepAnalCostiCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal tipoAnalisi As TipoRiepAnalisiCosti, ByVal codeCommessa As String, ByVal dataRicCosti As Date, ByVal paraRicCosti As String, ByVal dataRichElab As Date, ByVal userRichElab As String, ByVal statoElab As FunzioniPegasoWeb.jobsState, ByVal risultato As String) As Boolean
        Try
            ' Rewrites every data column and the audit columns of the summary row; INUSE,
            ' USERINUSE, PRGINUSE, DITTA and STATO are not set, so they keep their stored values.
            Dim strSQL As String = "UPDATE cyvinor_riepanalisicosti"
            strSQL += " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL += " PWUTENTE='" & Login.Utente & "',"
            strSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL += " DATARICCOSTI='" & dataRicCosti.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL += " PARARICCOSTI='" & Utility.ValidateString(If(paraRicCosti, ""), MatchType.SQL) & "',"
            strSQL += " DATARICHELAB='" & dataRichElab.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL += " USERRICHELAB='" & Utility.ValidateString(If(userRichElab, ""), MatchType.SQL) & "',"
            strSQL += " STATOELAB=" & CInt(statoElab) & ","
            strSQL += " RISULTATO='" & Utility.ValidateString(If(risultato, ""), MatchType.SQL) & "'"
            ' This WHERE uses the same DITTA filter as the read in recuperaRiepAnalisiCosti, so
            ' rows of other companies sharing code and type are not touched.
            strSQL += " WHERE (DITTA='" & Login.Azienda & "' OR DITTA='' OR DITTA IS NULL)"
            strSQL += " AND CODECOMMESSA=?"
            strSQL += " AND TIPOANALISI=" & CInt(tipoAnalisi)

            Dim cmdRiep As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdRiep.Parameters.AddWithValue("@CODECOMMESSA", If(codeCommessa, ""))
            ' Exactly one row must change. If both a company row and a blank-DITTA row exist for
            ' the same code and type, the update touches two and throws; if no row matches, it
            ' throws as well.
            If cmdRiep.ExecuteNonQuery <> 1 Then Throw New Exception("er_update_cyvinor_riepanalisicosti_" & codeCommessa)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''Sblocca i contatori della commessa
    Public Function SbloccaContatoriCommessa(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' Releases job counters in its own company transaction, committing on success and rolling
        ' back on failure.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If SbloccaContatoriCommessa(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then
                Throw New Exception("er_SbloccaContatori")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function SbloccaContatoriCommessa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim condizioni As StringCollection = New StringCollection
            ' Chooses whose holds are matched. With SbloccaInteroLogin, any USERINUSE starting
            ' with Login.IDLogin matches; if IDLogin were X, values such as X followed by anything
            ' qualify. Otherwise the literal default "SessionID" acts as a sentinel for the
            ' current Login.SessionID, and any other value is matched exactly as given.
            If SbloccaInteroLogin Then
                condizioni.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            ElseIf SessionID = "SessionID" Then
                condizioni.Add("USERINUSE='" & Login.SessionID & "'")
            Else
                condizioni.Add("USERINUSE='" & SessionID & "'")
            End If
            ' Limits the operation to counters whose CODICE starts with COMMESSA, so counters of
            ' other kinds held by the same session are not matched.
            condizioni.Add("CODICE LIKE 'COMMESSA%'")

            ' The conditions are handed to Utility.DBRecordLock for pw_contatori; a False result
            ' throws, which makes the wrapper roll back.
            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", condizioni, False, "SessionID", "", True) = False Then
                Throw New Exception("er_SbloccaContarori")
            End If

            Return True
        Catch ex As Exception
            ' The Catch has no Return, so after logging the function ends with Boolean's default
            ' value, False, which the wrapper treats as failure.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''Recupera la lista delle stazioni della commessa
    Public Function RecuperaListaStazioniCommessa(ByVal CodiceCommessa As String) As ArrayList
        ' Opens a connection without a transaction and delegates to the overload that takes
        ' connection and transaction. A Nothing list counts as failure and is logged with the job
        ' code, and Nothing is returned; the Finally closes the connection on that path too.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim listaStazioni As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing
            listaStazioni = RecuperaListaStazioniCommessa(DBdata, DBdataTran, CodiceCommessa)
            If listaStazioni Is Nothing Then Throw New Exception("er_RecuperaListaStazioniCommessa_" & CodiceCommessa)

            DBdata.Close()

            Return listaStazioni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

End Class
