' Guest records, guest-to-group links and guest clock-ins are read and written in the
' dt_accessi_osp, dt_accessi_ospitigruppi and an_accessi_gruppi tables through ODBC. Most
' operations come as overloads: one opens a connection from Login.DBAziendaString, one reuses a
' caller's connection, and one also takes a transaction, with the shorter forms passing Nothing or
' a fresh transaction down to the fullest form. Reads load a DataTable and turn each row into an
' object through a RiempiStruttura helper. Every method catches its own exceptions, logs them with
' Utility.LogRecord and returns Nothing or False instead of throwing.
Imports TelnoVan

Partial Public Class FunzioniGestioneAccessiHR

    ''' <summary>
    ''' Passes Nothing as the transaction, so the query runs on the bare connection; the caller must
    ''' have opened it already.
    ''' </summary>
    Public Function RecuperaOspitiDaDataAccesso(ByRef DBdata As Odbc.OdbcConnection, ByVal Data As Integer) As List(Of AnagraficaOspite)
        Try
            Return RecuperaOspitiDaDataAccesso(DBdata, Nothing, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only active guests (empty or null STATO) of the current company, or of no company,
    ''' whose validity window includes Data at both ends. For example, with VALIDITADA 5 and
    ''' VALIDITAA 10, a Data of 5, 7 or 10 matches and 11 does not. No matches gives an empty list,
    ''' while any error gives Nothing.
    ''' </summary>
    Public Function RecuperaOspitiDaDataAccesso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Data As Integer) As List(Of AnagraficaOspite)
        Try

            Dim Lista As New List(Of AnagraficaOspite)

            Dim sSQL As String

            ' Login.Azienda is placed into the SQL text as it is, with no ValidateString call,
            ' unlike the key values used elsewhere in this class.
            sSQL = "SELECT * FROM dt_accessi_osp WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            sSQL &= " AND VALIDITADA <= " & Data & " AND VALIDITAA >= " & Data

            Dim cmd As Odbc.OdbcCommand = Nothing
            ' A command given a transaction must be enlisted in it when the connection has one
            ' open, so the command is built with or without it depending on what the caller
            ' passed.
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(cmd)

            Dim newDataTable As New DataTable

            adapter.Fill(newDataTable)

            Dim RigaDati As IEnumerator
            RigaDati = newDataTable.Rows.GetEnumerator

            ' Each row is mapped by RiempiStrutturaAnagraficaOspite, which reads the enumerator's
            ' current row. The enumerator itself is passed rather than the row.
            While RigaDati.MoveNext()
                Lista.Add(RiempiStrutturaAnagraficaOspite(RigaDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection from start to finish: it opens the connection, delegates, and closes it
    ''' on both the normal and the error path.
    ''' </summary>
    Public Function RecuperaOspiteDaUUID(ByVal uuid As String) As AnagraficaOspite
        Dim DBAccessi As New Odbc.OdbcConnection
        Try
            DBAccessi.ConnectionString = Login.DBAziendaString
            DBAccessi.Open()
            Dim res As AnagraficaOspite = RecuperaOspiteDaUUID(DBAccessi, Nothing, uuid)
            DBAccessi.Close()

            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs after an early return or an exception, so the connection is released even when
            ' the query or Open fails partway.
            If DBAccessi.State <> Data.ConnectionState.Closed Then
                DBAccessi.Close()
            End If
        End Try
    End Function

    Public Function RecuperaOspiteDaUUID(ByRef DBdata As Odbc.OdbcConnection, ByVal uuid As String) As AnagraficaOspite
        Try

            Return RecuperaOspiteDaUUID(DBdata, Nothing, uuid)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If several rows match the UUID, the loop overwrites Ospite each time, so the last row wins.
    ''' If no row matches, the result is the blank AnagraficaOspite made up front, not Nothing, so
    ''' callers cannot tell "not found" apart from an empty record by a null check alone.
    ''' </summary>
    Public Function RecuperaOspiteDaUUID(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal uuid As String) As AnagraficaOspite
        Try
            Dim Ospite As New AnagraficaOspite

            Dim sSQL As String

            sSQL = "SELECT * FROM dt_accessi_osp WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' The UUID goes through ValidateString with the string-key match type before it is
            ' quoted into the WHERE clause.
            sSQL = sSQL & " AND UUID = '" & Utility.ValidateString(uuid, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "'"


            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(sSQL, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(cmd)

            Dim newDataTable As New DataTable
            adapter.Fill(newDataTable)

            Dim RigaDati As IEnumerator
            RigaDati = newDataTable.Rows.GetEnumerator
            While RigaDati.MoveNext()
                Ospite = RiempiStrutturaAnagraficaOspite(RigaDati)

            End While
            Return Ospite

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Maps the current row's CODICEOSPITE and CODICEGRUPPO columns by name through late binding on
    ''' the enumerator's Current. A missing column or a value that won't convert makes it log and
    ''' return Nothing, and list callers add that Nothing as it is.
    ''' </summary>
    Private Function RiempiStrutturaOspitiGruppi(ByVal RigheDati As IEnumerator) As OspitiGruppi

        Dim Ospite As OspitiGruppi
        Try

            Ospite = New OspitiGruppi With {
                .CodiceOspite = RigheDati.Current("CODICEOSPITE") _
                , .CodiceGruppo = RigheDati.Current("CODICEGRUPPO")
            }

            Return Ospite
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert: opens a connection, runs the insert in a new transaction, and commits
    ''' only if it succeeded. A False from the inner call is turned into an exception, so the
    ''' rollback in the Catch also covers that case.
    ''' </summary>
    Public Function InserisciAbilitazioniOspitiGruppi(ByVal CodiceGruppo As String, ByVal CodiceOspite As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim Result As Boolean

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Result = InserisciAbilitazioniOspitiGruppi(DBData, DBDataTran, CodiceGruppo, CodiceOspite)
            If Not Result Then Throw New Exception("er_InserisciAbilitazione")

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' skipped when there is nothing to undo.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Starts its own transaction on the caller's connection, so that connection must be open and
    ''' must not already hold an active transaction. The connection is left open for the caller.
    ''' </summary>
    Public Function InserisciAbilitazioniOspitiGruppi(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceGruppo As String, ByVal CodiceOspite As String) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim Result As Boolean

        Try

            DBDataTran = DBdata.BeginTransaction
            Result = InserisciAbilitazioniOspitiGruppi(DBdata, DBDataTran, CodiceGruppo, CodiceOspite)
            If Not Result Then Throw New Exception("er_InserisciAbilitazione")

            DBDataTran.Commit()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The transaction is committed or rolled back by the caller, never here. The method returns
    ''' False, without throwing, when the license check fails, the SQL fails, or the row count is
    ''' anything other than one.
    ''' </summary>
    Public Function InserisciAbilitazioniOspitiGruppi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceGruppo As String, ByVal CodiceOspite As String) As Boolean
        Try

            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            Dim sSQL As String
            ' Lock columns are written as not in use (INUSE 0, empty USERINUSE and PRGINUSE). The
            ' audit columns take the database's CURRENT_TIMESTAMP plus the current user and
            ' application, and STATO is set empty so the new link matches the active-row filters
            ' used by the readers below.
            sSQL = "INSERT INTO dt_accessi_ospitigruppi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICEGRUPPO, CODICEOSPITE) VALUES"
            sSQL = sSQL & "(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "','',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "',"
            sSQL = sSQL & "'" & Utility.ValidateString(CodiceOspite, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "')"


            Dim cmd As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one inserted row counts as success, so a driver that reports any other count
            ' makes the whole insert fail.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciAbilitazione")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained delete in its own transaction. The exception text carries the group and guest
    ''' codes so the log line names the link that failed.
    ''' </summary>
    Public Function EliminaAbilitazioniOspitiGruppi(ByVal CodGruppo As String, ByVal Codiceospite As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            ' On success the transaction is committed here and the Finally block closes the
            ' connection. On failure the Catch logs first and then rolls back.
            If Not EliminaAbilitazioniOspitiGruppi(DBdata, DBDataTran, CodGruppo, Codiceospite) Then
                Throw New Exception("er_EliminaAbilitazione_" & CodGruppo & "_" & Codiceospite)
            Else
                DBDataTran.Commit()
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Deletes the one link row matching both codes through Utility.DeleteRecord, with the
    ''' conditions passed as separate column=value strings. It uses the caller's transaction and
    ''' treats any affected-row count other than one, including zero when no link exists, as a
    ''' failure.
    ''' </summary>
    Public Function EliminaAbilitazioniOspitiGruppi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodGruppo As String, ByVal Codiceospite As String) As Boolean
        Try


            Dim EliminaAutorizzati As New System.Collections.Specialized.StringCollection

            EliminaAutorizzati.Add("CODICEGRUPPO='" & Utility.ValidateString(CodGruppo, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "'")
            EliminaAutorizzati.Add("CODICEOSPITE='" & Utility.ValidateString(Codiceospite, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_ospitigruppi", EliminaAutorizzati, True) <> 1 Then
                Throw New Exception("er_EliminaAbilitazioniOspitiGruppi_" & CodGruppo & "_" & Codiceospite)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection around the transactional overload and returns that
    ''' overload's result unchanged.
    ''' </summary>
    Public Function RecuperaAbilitazioniOspite(ByVal CodiceOspite As String) As OspitiGruppi
        Dim DBAccessi As New Odbc.OdbcConnection
        Try
            DBAccessi.ConnectionString = Login.DBAziendaString
            DBAccessi.Open()
            Dim res As OspitiGruppi = RecuperaAbilitazioniOspite(DBAccessi, Nothing, CodiceOspite)
            DBAccessi.Close()

            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAccessi.State <> Data.ConnectionState.Closed Then
                DBAccessi.Close()
            End If
        End Try
    End Function

    Public Function RecuperaAbilitazioniOspite(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceOspite As String) As OspitiGruppi
        Try

            Return RecuperaAbilitazioniOspite(DBdata, Nothing, CodiceOspite)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a single link even when a guest belongs to several groups: the loop keeps only the
    ''' last row returned. When there are no rows it returns an empty OspitiGruppi instead of
    ''' Nothing. For every link, use RecuperaListaGruppiDaOspite.
    ''' </summary>
    Public Function RecuperaAbilitazioniOspite(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceOspite As String) As OspitiGruppi
        Try
            Dim Autorizzazione As New OspitiGruppi

            Dim SQLString As String

            SQLString = "SELECT * FROM dt_accessi_ospitigruppi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            ' The statement ends with a semicolon inside the string, which is passed to the ODBC
            ' driver as it is.
            SQLString = SQLString & " AND CODICEOSPITE = '" & Utility.ValidateString(CodiceOspite, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "';"


            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(cmd)

            Dim newDataTable As New DataTable
            adapter.Fill(newDataTable)

            Dim RigaDati As IEnumerator
            RigaDati = newDataTable.Rows.GetEnumerator
            While RigaDati.MoveNext()
                Autorizzazione = RiempiStrutturaOspitiGruppi(RigaDati)
            End While

            Return Autorizzazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection, closing it on success and again in Finally if an error left it open.
    ''' </summary>
    Public Function RecuperaListaOspitiDaGruppo(ByVal CodiceGruppo As String) As ArrayList
        Dim DBAccessi As New Odbc.OdbcConnection
        Try
            DBAccessi.ConnectionString = Login.DBAziendaString
            DBAccessi.Open()
            Dim res As ArrayList = RecuperaListaOspitiDaGruppo(DBAccessi, Nothing, CodiceGruppo)
            DBAccessi.Close()

            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAccessi.State <> Data.ConnectionState.Closed Then
                DBAccessi.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaOspitiDaGruppo(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceGruppo As String) As ArrayList

        Try
            Return RecuperaListaOspitiDaGruppo(DBdata, Nothing, CodiceGruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an untyped ArrayList whose items are OspitiGruppi objects, one per active link row
    ''' for the group in the current or blank company. An item is Nothing when its row failed to
    ''' map. No rows gives an empty list, and a query error gives Nothing.
    ''' </summary>
    Public Function RecuperaListaOspitiDaGruppo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceGruppo As String) As ArrayList
        Try

            Dim Lista As New ArrayList

            Dim SQLString As String

            SQLString = "SELECT * FROM dt_accessi_ospitigruppi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString = SQLString & " AND CODICEGRUPPO = '" & Utility.ValidateString(CodiceGruppo, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "';"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                cmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(cmd)

            Dim newDataTable As New DataTable
            adapter.Fill(newDataTable)

            Dim RigaDati As IEnumerator
            RigaDati = newDataTable.Rows.GetEnumerator
            While RigaDati.MoveNext()
                Lista.Add(RiempiStrutturaOspitiGruppi(RigaDati))
            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection only for this lookup and always closes it before returning.
    ''' </summary>
    Public Function RecuperaListaGruppiDaOspite(ByVal CodiceOspite As String) As List(Of AnagraficaGruppiAccesso)
        Dim DBAccessi As New Odbc.OdbcConnection
        Try
            DBAccessi.ConnectionString = Login.DBAziendaString

            DBAccessi.Open()
            Dim lista As List(Of AnagraficaGruppiAccesso) = RecuperaListaGruppiDaOspite(DBAccessi, Nothing, CodiceOspite)
            DBAccessi.Close()

            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAccessi.State <> Data.ConnectionState.Closed Then
                DBAccessi.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaGruppiDaOspite(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceOspite As String) As List(Of AnagraficaGruppiAccesso)
        Try
            Return RecuperaListaGruppiDaOspite(DBData, Nothing, CodiceOspite)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads group records from an_accessi_gruppi through an IN subquery on the link table. The
    ''' company and STATO filters are applied only to the group table, not to the link rows in the
    ''' subquery. Each group appears once even if it is linked more than once, since the IN clause
    ''' only tests membership.
    ''' </summary>
    Public Function RecuperaListaGruppiDaOspite(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal CodiceOspite As String) As List(Of AnagraficaGruppiAccesso)
        Try
            Dim Lista As New List(Of AnagraficaGruppiAccesso)

            Dim SQLString As String

            SQLString = "SELECT * FROM an_accessi_gruppi WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            SQLString = SQLString & " AND CODICE IN (SELECT CODICEGRUPPO FROM dt_accessi_ospitigruppi WHERE CODICEOSPITE = '" & Utility.ValidateString(CodiceOspite, TelnoVan.TelnoVan.MatchType.VALORECHIAVESTRINGA) & "');"

            Dim cmd As Odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                cmd = New Odbc.OdbcCommand(SQLString, DBData)
            Else
                cmd = New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            Dim adapter As New Odbc.OdbcDataAdapter(cmd)

            Dim newDataTable As New DataTable
            adapter.Fill(newDataTable)

            Dim RigaDati As IEnumerator
            RigaDati = newDataTable.Rows.GetEnumerator
            While RigaDati.MoveNext()
                ' RiempiStrutturaGruppiAccesso turns the current group row into an
                ' AnagraficaGruppiAccesso.
                Lista.Add(RiempiStrutturaGruppiAccesso(RigaDati))

            End While
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a clock-in record from ten named columns of the current row. The
    ''' RIEPILOGOREGOLAACCESSO column fills the RiepilogoRegoleAccesso property. Any missing column
    ''' or failed conversion, such as a DBNull going into a typed property, logs and returns
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTimbratureOspiti(ByVal RigheDati As IEnumerator) As TimbratureOspiti

        Dim Timbratura As TimbratureOspiti
        Try

            Timbratura = New TimbratureOspiti With {
                .Chiave = RigheDati.Current("CHIAVE") _
                , .Ospite = RigheDati.Current("OSPITE") _
                , .DataOra = RigheDati.Current("DATAORA") _
                , .DataOraTimbr = RigheDati.Current("DATAORATIMBR") _
                , .Badge = RigheDati.Current("BADGE") _
                , .UUID = RigheDati.Current("UUID") _
                , .Gruppo = RigheDati.Current("GRUPPO") _
                , .Zona = RigheDati.Current("ZONA") _
                , .RiepilogoRegoleAccesso = RigheDati.Current("RIEPILOGOREGOLAACCESSO") _
                , .TipoTimbratura = RigheDati.Current("TIPOTIMBRATURA")
            }

            Return Timbratura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, delegates to the transactional overload, and commits
    ''' whenever that call returns normally, whatever value it gives back. Only an exception leads
    ''' to rollback and a False result.
    ''' </summary>
    Public Function InserisciTimbratureOspiti(ByVal Ospite As String, ByVal DataOra As DateTime, ByVal DataOraTimbr As DateTime, ByVal Badge As String, ByVal UUID As String, ByVal Gruppo As String, ByVal Zona As String, ByVal RiepilogoRegoleAccesso As String, ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim Result As Integer

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' Result is an Integer holding the delegated Boolean result, so it is converted back
            ' to Boolean on return.
            Result = InserisciTimbratureOspiti(DBData, DBDataTran, Ospite, DataOra, DataOraTimbr, Badge, UUID, Gruppo, Zona, RiepilogoRegoleAccesso, TipoTimbratura)

            DBDataTran.Commit()
            DBData.Close()
            Return Result
        Catch ex As Exception
            ' Rolls back only if the transaction was started. Failures in ConnectionString or Open
            ' leave DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens a transaction on the caller's open connection, commits it after the delegated insert,
    ''' and leaves the connection open. The connection must not already have an active transaction.
    ''' </summary>
    Public Function InserisciTimbratureOspiti(ByRef DBdata As Odbc.OdbcConnection, ByVal Ospite As String, ByVal DataOra As DateTime, ByVal DataOraTimbr As DateTime, ByVal Badge As String, ByVal UUID As String, ByVal Gruppo As String, ByVal Zona As String, ByVal RiepilogoRegoleAccesso As String, ByVal TipoTimbratura As FunzioniHR.TipoTimbratura) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim Result As Integer

        Try

            DBDataTran = DBdata.BeginTransaction
            Result = InserisciTimbratureOspiti(DBdata, DBDataTran, Ospite, DataOra, DataOraTimbr, Badge, UUID, Gruppo, Zona, RiepilogoRegoleAccesso, TipoTimbratura)

            DBDataTran.Commit()

            Return Result
        Catch ex As Exception
            ' Rollback is skipped when BeginTransaction itself threw, because DBDataTran is then
            ' still Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
End Class
