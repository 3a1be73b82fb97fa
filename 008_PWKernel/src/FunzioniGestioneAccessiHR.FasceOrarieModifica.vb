' Maintains time-band records kept as a header table and a rows table, along with the access rules
' that point at them: it edits, cancels, restores and deletes them, checks whether a code is
' already taken, locks and unlocks header records, and inserts group–employee enablement rows.
' Most operations come as three overloads. The first opens a connection from Login.DBAziendaString
' and starts its own transaction, the second starts a transaction on a caller's open connection,
' and the third runs the SQL inside a caller's connection and transaction. The outer two commit
' only when the inner one returns True and roll back otherwise, while the inner one logs any
' exception and returns False instead of throwing. Each UPDATE and the INSERT stamp PWDATA,
' PWUTENTE and PWPROGRAMMA from Login.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web
Imports System.Drawing
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniGestioneAccessiHR

#Region " Variabili private"
#End Region

    ''' <summary>
    ''' Only this transactional form exists, so the caller must supply an open connection and
    ''' transaction and decide whether to commit. CodiceFascia and Giorno are used only to build the
    ''' error message; the row itself is found by Chiave alone.
    ''' </summary>
    Public Function ModificaRigaFasciaOraria(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceFascia As String, ByVal Giorno As GiorniSettimana, ByVal OraInzio As Integer, ByVal OraFine As Integer, ByVal MinInizio As Integer, ByVal MinFine As Integer) As Boolean
        Try

            ' The license check runs before any SQL. The exception it raises is caught below, so
            ' the caller only sees False and nothing is written.
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            ' No range check is made on the hour and minute values; they are written as given. For
            ' example, OraInzio=8 and MinInizio=30 produce "ORAINIZIO = 8," and "MININIZIO = 30,".
            Dim sSql As String = "UPDATE dt_accessi_fascia_oraria_rows SET "
            sSql &= " PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?,"
            sSql &= " ORAINIZIO = " & OraInzio & ","
            sSql &= " ORAFINE = " & OraFine & ","
            sSql &= " MININIZIO = " & MinInizio & ","
            sSql &= " MINFINE = " & MinFine
            sSql &= " WHERE CHIAVE = " & Chiave

            Dim ocmd As New OdbcCommand(sSql, DBData, DBDataTran)
            ' ODBC binds "?" markers by position, not by name, so the two AddWithValue calls must
            ' stay in the same order as PWUTENTE and PWPROGRAMMA in the SQL. A Nothing user or
            ' program is stored as an empty string.
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))

            ' Exactly one updated row counts as success. Zero rows (key not found) and more than
            ' one both raise an error.
            If ocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificaRigheFasciaOraria_" & CodiceFascia & "_" & Giorno)

            Return True

        Catch ex As Exception
            ' No rollback happens here because the transaction belongs to the caller; returning
            ' False is what tells the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Owns the whole unit of work: it opens the connection, begins a transaction, delegates to the
    ''' transactional overload, and commits only on True.
    ''' </summary>
    Public Function ModificaTestataFasciaOraria(ByVal Codice As String, ByVal Descrizione As String) As Boolean

        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing

        Try

            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            ' The inner overload reports failure by returning False rather than throwing. Turning
            ' that into an exception sends control into Catch, where the rollback happens.
            If ModificaTestataFasciaOraria(odbcXML, odbcTran, Codice, Descrizione) = False Then Throw New Exception("er_ModificaTestataFasciaOraria_" & Codice)

            odbcTran.Commit()
            odbcXML.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' odbcTran is still Nothing when Open or BeginTransaction failed, so the guard avoids
            ' calling Rollback on a transaction that was never started.
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Return False
        Finally
            ' Finally closes the connection on the failure path, where the Close after Commit was
            ' never reached.
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection. It starts and ends its own transaction on
    ''' that connection but leaves the connection open for the caller to close.
    ''' </summary>
    Public Function ModificaTestataFasciaOraria(ByRef DBData As OdbcConnection, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcTran = DBData.BeginTransaction()
            If ModificaTestataFasciaOraria(DBData, odbcTran, Codice, Descrizione) = False Then Throw New Exception("er_ModificaTestataFasciaOraria_" & Codice)
            odbcTran.Commit()
            Return True
        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes only the description of the header row matching Codice. Every value is bound as a
    ''' positional parameter in the order user, program, description, code.
    ''' </summary>
    Public Function ModificaTestataFasciaOraria(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String) As Boolean
        Try


            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim sSql As String = "UPDATE dt_accessi_fascia_oraria_head "
            sSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?,"
            sSql &= " DESCRIZIONE = ?"
            sSql &= " WHERE CODICE = ?"

            Dim ocmd As New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ocmd.Parameters.AddWithValue("?", If(Descrizione, ""))
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))
            ' Exactly one header row must match the code. An unknown code gives 0 and is reported
            ' as a failure.
            If ocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_modificatestataFasciaOraria_" & Codice)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same open, begin, delegate, commit-or-rollback and close pattern as the other self-contained
    ''' overloads, applied to deleting one row by key.
    ''' </summary>
    Public Function EliminaRigaFasciaOraria(ByVal Chiave As Integer) As Boolean

        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing

        Try

            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            If EliminaRigaFasciaOraria(odbcXML, odbcTran, Chiave) = False Then Throw New Exception("er_EliminaRigaFasciaOraria_" & Chiave)

            odbcTran.Commit()
            odbcXML.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Begins its own transaction on the caller's open connection and leaves the connection open
    ''' afterwards.
    ''' </summary>
    Public Function EliminaRigaFasciaOraria(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As Boolean
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcTran = DBData.BeginTransaction()
            If EliminaRigaFasciaOraria(DBData, odbcTran, Chiave) = False Then Throw New Exception("er_EliminaRigaFasciaOraria_" & Chiave)
            odbcTran.Commit()
            Return True
        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Physically deletes a single row by its integer key. The header and the rules are not
    ''' touched.
    ''' </summary>
    Public Function EliminaRigaFasciaOraria(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim sSql As String = "DELETE FROM  dt_accessi_fascia_oraria_rows WHERE CHIAVE = " & Chiave
            Dim ocmd As New OdbcCommand(sSql, DBData, DBDataTran)

            ' Only a negative count is treated as failure, so deleting a key that no longer exists
            ' succeeds. For example, Chiave=42 with no such row returns 0 rows, and the method
            ' still returns True.
            If ocmd.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaRigaFasciaOraria_" & Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained cancel: all three updates in the transactional overload commit together or
    ''' are rolled back together.
    ''' </summary>
    Public Function AnnullaFasciaOraria(ByVal Codice As String) As Boolean

        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing

        Try

            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            If AnnullaFasciaOraria(odbcXML, odbcTran, Codice) = False Then Throw New Exception("er_AnnullaFasciaOraria_" & Codice)

            odbcTran.Commit()
            odbcXML.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts a transaction on the caller's open connection so that the header, rows and rules
    ''' updates commit as one unit.
    ''' </summary>
    Public Function AnnullaFasciaOraria(ByRef DBData As OdbcConnection, ByVal Codice As String) As Boolean
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcTran = DBData.BeginTransaction()
            If AnnullaFasciaOraria(DBData, odbcTran, Codice) = False Then Throw New Exception("er_AnnullaFasciaOraria_" & Codice)
            odbcTran.Commit()
            Return True
        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Performs a logical cancel by setting STATO to 'A' on the header, then on its rows, then on
    ''' the access rules referencing the code, all inside the caller's transaction. If the header
    ''' step fails, the later statements never run.
    ''' </summary>
    Public Function AnnullaFasciaOraria(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try

            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If


            Dim sSql As String = "UPDATE dt_accessi_fascia_oraria_head SET"
            sSql &= " STATO = 'A',"
            sSql &= " PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?"
            sSql &= " WHERE CODICE = ?"

            Dim ocmd As New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))

            ' The header must match exactly once. Codice "F1" with no header row yields 0, so the
            ' method returns False before any rows or rules are changed.
            If ocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AnnullaFasciaOraria_" & Codice)

            sSql = "UPDATE dt_accessi_fascia_oraria_rows "
            sSql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?,"
            sSql &= " STATO = 'A'"
            sSql &= " WHERE CODICEFASCIA = ?"

            ocmd = New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))

            ' Zero rows is accepted here, because a header may have no rows yet.
            If ocmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AnnullaFasciaOrariaRighe_" & Codice)

            ' Rules are matched through their own CODICEFASCIAORARIA column. Zero matching rules
            ' is also accepted.
            sSql = "UPDATE dt_accessi_regole SET"
            sSql &= " STATO = 'A',"
            sSql &= " PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?"
            sSql &= " WHERE CODICEFASCIAORARIA = ?"

            ocmd = New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))
            If ocmd.ExecuteNonQuery < 0 Then Throw New Exception("er_Regoleaccessodacodicefascia_" & Codice)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained physical delete of a time band. It commits only if the header, rows and rules
    ''' deletes all succeed.
    ''' </summary>
    Public Function EliminaFasciaOraria(ByVal Codice As String) As Boolean

        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing

        Try

            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            If EliminaFasciaOraria(odbcXML, odbcTran, Codice) = False Then Throw New Exception("er_EliminaFasciaOraria_" & Codice)

            odbcTran.Commit()
            odbcXML.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Wraps the transactional delete in a transaction started on the caller's open connection.
    ''' </summary>
    Public Function EliminaFasciaOraria(ByRef DBData As OdbcConnection, ByVal Codice As String) As Boolean
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcTran = DBData.BeginTransaction()
            If EliminaFasciaOraria(DBData, odbcTran, Codice) = False Then Throw New Exception("er_EliminaFasciaOraria_" & Codice)
            odbcTran.Commit()
            Return True
        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Physically deletes the header, then its rows, then the access rules referencing the code.
    ''' All three run inside the caller's transaction, so a caller rollback restores all of them
    ''' together.
    ''' </summary>
    Public Function EliminaFasciaOraria(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try


            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If


            Dim sSql As String = "DELETE FROM dt_accessi_fascia_oraria_head WHERE CODICE = ?"

            Dim ocmd As New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))

            ' The header must be deleted exactly once. If the code is missing, the method stops
            ' before touching the rows or the rules.
            If ocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AnnullaFasciaOraria_" & Codice)

            ' The rows and rules deletes accept zero affected rows, so a band with no rows or
            ' rules still deletes cleanly.
            sSql = "DELETE FROM dt_accessi_fascia_oraria_rows WHERE CODICEFASCIA = ?"
            ocmd = New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))
            If ocmd.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaFasciaOraria_" & Codice)


            sSql = "DELETE FROM dt_accessi_regole WHERE CODICEFASCIAORARIA = ?"
            ocmd = New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))
            If ocmd.ExecuteNonQuery < 0 Then Throw New Exception("er_EliminaRegoledaFasciaOraria_" & Codice)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained restore with the usual open, transaction, commit-on-True and rollback
    ''' pattern.
    ''' </summary>
    Public Function RipristinaFasciaOraria(ByVal Codice As String) As Boolean

        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing

        Try

            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            If RipristinaFasciaOraria(odbcXML, odbcTran, Codice) = False Then Throw New Exception("er_RipristinaFasciaOraria_" & Codice)

            odbcTran.Commit()
            odbcXML.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts its own transaction on the caller's open connection for the two restore updates.
    ''' </summary>
    Public Function RipristinaFasciaOraria(ByRef DBData As OdbcConnection, ByVal Codice As String) As Boolean
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcTran = DBData.BeginTransaction()
            If RipristinaFasciaOraria(DBData, odbcTran, Codice) = False Then Throw New Exception("er_RipristinaFasciaOraria_" & Codice)
            odbcTran.Commit()
            Return True
        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets STATO back to '' on the header and its rows. dt_accessi_regole is not updated here, so
    ''' rules set to 'A' by AnnullaFasciaOraria keep that state after a restore.
    ''' </summary>
    Public Function RipristinaFasciaOraria(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try

            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If


            Dim sSql As String = "UPDATE dt_accessi_fascia_oraria_head SET STATO = '', "
            sSql &= " PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?"
            sSql &= " WHERE CODICE = ?"

            Dim ocmd As New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))

            ' Exactly one header row must match. Otherwise the rows are left unchanged and the
            ' method returns False.
            If ocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AnnullaFasciaOraria_" & Codice)

            sSql = "UPDATE dt_accessi_fascia_oraria_rows SET "
            sSql &= " PWDATA=CURRENT_TIMESTAMP,"
            sSql &= " PWUTENTE=?,"
            sSql &= " PWPROGRAMMA=?,"
            sSql &= " STATO = '' WHERE CODICEFASCIA = ?"

            ocmd = New OdbcCommand(sSql, DBData, DBDataTran)
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            ocmd.Parameters.AddWithValue("?", If(Codice, ""))

            ' Zero rows is accepted, since the band may have no rows.
            If ocmd.ExecuteNonQuery < 0 Then Throw New Exception("er_AnnullaFasciaOrariaRighe_" & Codice)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Read-only check: it opens a connection but starts no transaction and passes Nothing as the
    ''' transaction to the worker overload. Any failure is returned as stResult.errore.
    ''' </summary>
    Public Function ControllaCodiceFasciaOrariaUnivoco(ByVal Codice As String) As stResult

        Dim odbcXML As New OdbcConnection
        Try
            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            Dim Result As stResult
            Dim odbctran As OdbcTransaction = Nothing
            Result = ControllaCodiceFasciaOrariaUnivoco(odbcXML, odbctran, Codice)
            odbcXML.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction and passes Nothing so the worker
    ''' builds a command without one.
    ''' </summary>
    Public Function ControllaCodiceFasciaOrariaUnivoco(ByRef DBdata As OdbcConnection, ByVal Codice As String) As stResult
        Try
            Dim odbctran As OdbcTransaction = Nothing
            Return ControllaCodiceFasciaOrariaUnivoco(DBdata, odbctran, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function
    ''' <summary>
    ''' Counts header rows with this code that are either shared (DITTA null or empty) or owned by
    ''' the current company. stResult.eseguito means the code is already in use, nonPresente means
    ''' it is free, and errore means the query failed. For example, code "F1" existing with DITTA=''
    ''' returns 1, which gives eseguito.
    ''' </summary>
    Public Function ControllaCodiceFasciaOrariaUnivoco(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As stResult
        Try


            Dim sSql As String = "SELECT COUNT(*) FROM dt_accessi_fascia_oraria_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' The code is embedded in the SQL text after Utility.ValidateString with MatchType.Qt,
            ' so the only "?" marker left is the DITTA value.
            sSql &= " AND CODICE = '" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Qt) & "'"
            Dim ocmd As OdbcCommand = Nothing
            ' The command constructor is chosen by whether a transaction was supplied, since the
            ' overloads above pass Nothing.
            If DBDataTran Is Nothing Then
                ocmd = New OdbcCommand(sSql, DBData)
            Else
                ocmd = New OdbcCommand(sSql, DBData, DBDataTran)
            End If
            ' This single parameter fills the DITTA=? marker; a Nothing company becomes an empty
            ' string.
            ocmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))

            If ocmd.ExecuteScalar > 0 Then
                Return stResult.eseguito
            Else
                Return stResult.nonPresente
            End If



        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function
    ''' <summary>
    ''' The default value "SessionID" is a sentinel. Left as is, the worker overload uses
    ''' Login.SessionID instead of a caller-supplied session.
    ''' </summary>
    Public Function SbloccaRecordFasciaOraria(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            ' The result of the inner unlock decides whether the transaction is committed or
            ' rolled back.
            If SbloccaRecordFasciaOraria(odbcXML, odbcTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordMagazzino")

            odbcTran.Commit()
            odbcXML.Close()

            Return True

        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds a list of conditions on USERINUSE and PRGINUSE and hands it to Utility.DBRecordLock
    ''' for the header table, passing False where BloccaRecordFasciaOraria passes True.
    ''' </summary>
    Public Function SbloccaRecordFasciaOraria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim FilterAnd As New Collections.Specialized.StringCollection
            ' With SbloccaInteroLogin set, a prefix match is used. For example, IDLogin "L7" gives
            ' "USERINUSE LIKE'L7%'", which matches any USERINUSE value beginning with L7.
            If SbloccaInteroLogin = True Then
                FilterAnd.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' A SessionID equal to the literal default means none was given, so the current
                ' Login.SessionID is matched exactly.
                If SessionID = "SessionID" Then
                    FilterAnd.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    FilterAnd.Add("USERINUSE='" & SessionID & "'")
                End If
            End If
            ' Restricts the match to records whose PRGINUSE is 'GestioneAccessiHR'.
            FilterAnd.Add("PRGINUSE='GestioneAccessiHR'")
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_accessi_fascia_oraria_head", FilterAnd, False, "GestioneAccessiHR") Then Throw New Exception("er_BloccaRecord")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained lock of one header by code, committed only when the worker overload returns
    ''' True.
    ''' </summary>
    Public Function BloccaRecordFasciaOraria(ByVal Codice As String) As Boolean
        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()

            If BloccaRecordFasciaOraria(odbcXML, odbcTran, Codice) = False Then Throw New Exception("er_BloccaRecord")

            odbcTran.Commit()
            odbcXML.Close()
            Return True
        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Filters on the validated CODICE and first asks Utility.IsDBRecordLock whether the record is
    ''' already locked. DBRecordLock is called with True only when isLock is False; when the record
    ''' is already locked, the method returns True without calling it.
    ''' </summary>
    Public Function BloccaRecordFasciaOraria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim FilterAnd As New Collections.Specialized.StringCollection
            FilterAnd.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Qt) & "'")
            If Utility.IsDBRecordLock(DBdata, DBdataTran, FilterAnd, "dt_accessi_fascia_oraria_head").isLock = False Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "dt_accessi_fascia_oraria_head", FilterAnd, True, , "GestioneAccessiHR") Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Owns the connection and transaction and commits only if the inner overload succeeds.
    ''' </summary>
    Public Function InserisciAbilitazioniDipendentiGruppi(ByVal CodiceGruppo As String, ByVal CodiceDipendente As String) As Boolean
        Dim odbcXML As New OdbcConnection
        Dim odbcTran As OdbcTransaction = Nothing
        Try

            odbcXML.ConnectionString = Login.DBAziendaString
            odbcXML.Open()
            odbcTran = odbcXML.BeginTransaction()
            ' The inner overload returns False instead of throwing, so the result is checked and
            ' turned into an exception that reaches the rollback in Catch.
            Dim RiferimentoTestata As Boolean = InserisciAbilitazioniDipendentiGruppi(odbcXML, odbcTran, CodiceGruppo, CodiceDipendente)
            If RiferimentoTestata = False Then Throw New Exception("er_InserisciAbilitazione")
            odbcTran.Commit()
            odbcXML.Close()
            Return True

        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not odbcXML.State = ConnectionState.Closed Then odbcXML.Close()
        End Try
    End Function
    ''' <summary>
    ''' Starts its own transaction on the caller's open connection. CodiceUtente is passed on as the
    ''' employee code.
    ''' </summary>
    Public Function InserisciAbilitazioniDipendentiGruppi(ByRef DBdata As OdbcConnection, ByVal CodiceGruppo As String, ByVal CodiceUtente As String) As Boolean
        Dim odbcTran As OdbcTransaction = Nothing
        Try
            odbcTran = DBdata.BeginTransaction()
            Dim RiferimentoTestata As Boolean = InserisciAbilitazioniDipendentiGruppi(DBdata, odbcTran, CodiceGruppo, CodiceUtente)
            If RiferimentoTestata = False Then Throw New Exception("er_InserisciAbilitazione")
            odbcTran.Commit()
            Return True

        Catch ex As Exception
            If Not odbcTran Is Nothing Then odbcTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one enablement row linking a group code to an employee code for the current company.
    ''' No check for an existing pair is made here, and exactly one inserted row counts as success.
    ''' </summary>
    Public Function InserisciAbilitazioniDipendentiGruppi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceGruppo As String, ByVal CodiceDipendente As String) As Boolean
        Try
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim sSql As String = "INSERT INTO dt_accessi_dipendentigruppi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICEGRUPPO, CODICEDIPENDENTE) VALUES"
            ' The values must line up with the column list: 0 and two empty strings for INUSE,
            ' USERINUSE and PRGINUSE, the timestamp for PWDATA, two markers for user and program,
            ' then the company, an empty STATO, the group code and the employee code.
            sSql &= "(0,'','',CURRENT_TIMESTAMP,?,?,'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Qt) & "','',"
            sSql &= "'" & Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.Qt) & "',"
            sSql &= "'" & Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.Qt) & "')"
            Dim ocmd As New OdbcCommand(sSql, DBdata, DBdataTran)
            ' Only the two "?" markers are bound, in the order PWUTENTE then PWPROGRAMMA. Every
            ' other value is already in the SQL text.
            ocmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            ocmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            If ocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciAbilitazione")
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
