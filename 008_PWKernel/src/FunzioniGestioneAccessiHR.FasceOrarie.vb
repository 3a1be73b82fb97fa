' Reads and writes time bands over ODBC against the company database named by
' Login.DBAziendaString. A band is a head record keyed by CODICE in dt_accessi_fascia_oraria_head,
' plus rows in dt_accessi_fascia_oraria_rows, each keyed by CHIAVE and holding a day and a start
' and end hour and minute. The same file also lists the access groups flagged for guest use. Most
' operations come as three overloads: one opens its own connection, one takes the caller's open
' connection, and the innermost takes a connection and a transaction and runs the SQL. For writes,
' the outer overloads commit only when the inner call returns True and roll back otherwise. Every
' catch block logs through Utility.LogRecord and reports failure as False or Nothing instead of
' throwing.
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan

Imports Ionic.Zip

Partial Public Class FunzioniGestioneAccessiHR

    'Dichiarazione Variabili Private della classe


    Public Function RecuperaListaGruppiOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As ArrayList

        ' Every failure, including a failed connection or a bad row mapping, ends in the Catch
        ' below, so callers get Nothing on error and never an exception.
        Try

            'Creo Command
            Dim strQ As String
            ' Keeps groups that have no company or the current company, have no STATO value, and
            ' are flagged USOOSPITI = 1. ODBC binds the single ? by position, so the parameter
            ' name added below is only a label.
            strQ = "SELECT * FROM an_accessi_gruppi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND USOOSPITI = 1"

            ' The command is enlisted in the transaction only when the caller passes one; with
            ' Nothing it runs on the bare connection.
            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strQ, DBdata)
            Else
                DbCommand = New OdbcCommand(strQ, DBdata, DBdataTran)
            End If
            ' When Login.Azienda is Nothing an empty string is sent, so DITTA='' and DITTA=?
            ' coincide and only groups with no company match.
            DbCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim MyDataAdapter As New OdbcDataAdapter(DbCommand)

            Dim Dati As New DataTable
            MyDataAdapter.Fill(Dati)

            ' Ciclo tutte le righe
            Dim rowEnumerator As IEnumerator = Dati.Rows.GetEnumerator
            ' An empty result set gives an empty list rather than Nothing, so callers can tell "no
            ' guest groups" apart from "query failed".
            Dim ListaGruppiAccessi As New ArrayList

            While rowEnumerator.MoveNext
                ' Each DataRow is turned into a structure by RiempiStrutturaGruppiAccesso, which
                ' reads the row the enumerator has just moved to.
                ListaGruppiAccessi.Add(RiempiStrutturaGruppiAccesso(rowEnumerator))
            End While

            RecuperaListaGruppiOspiti = ListaGruppiAccessi

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#Region "Struttura Dati"


    ''' <summary>
    ''' Copies CODICE and DESCRIZIONE from the DataRow the enumerator currently points at. The
    ''' caller must already have called MoveNext and got True, otherwise Current has no row to read.
    ''' Any exception, such as a value that cannot convert to the field type, is logged and Nothing
    ''' is returned, so a caller's result can hold Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTestataFasciaOraria(ByVal RigheDati As System.Collections.IEnumerator) As TestataFasciaOraria
        Try
            Dim Struttura As New TestataFasciaOraria

            With Struttura
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
            End With

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps one rows-table record, including the renames MININIZIO to MinutiInizio and MINFINE to
    ''' MinutiFine. It has the same precondition as the head mapper: the enumerator must be
    ''' positioned on a row, and on any exception it logs and returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigheFasciaOraria(ByVal RigheDati As System.Collections.IEnumerator) As RigheFasciaOraria
        Try
            Dim Struttura As New RigheFasciaOraria

            With Struttura
                .Chiave = RigheDati.Current("CHIAVE")
                .CodiceFascia = RigheDati.Current("CODICEFASCIA")
                .Giorno = RigheDati.Current("GIORNO")
                .OraInizio = RigheDati.Current("ORAINIZIO")
                .OraFine = RigheDati.Current("ORAFINE")
                .MinutiInizio = RigheDati.Current("MININIZIO")
                .MinutiFine = RigheDati.Current("MINFINE")
            End With

            Return Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Inserimento Fascia Oraria"

    ''' <summary>
    ''' Standalone entry point. It opens its own connection and transaction, delegates to the
    ''' four-argument overload, and commits only if that overload returned True.
    ''' </summary>
    Public Function InserisciTestataFasciaOraria(ByVal Codice As String _
                                                 , ByVal Descrizione As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            Dim bOK As Boolean
            bOK = InserisciTestataFasciaOraria(DBData, DBTran, Codice, Descrizione)

            ' Turning False into an exception sends it into the Catch, so the rollback happens in
            ' one place.
            If bOK = False Then
                Throw New Exception("er_InserisciTestataFasciaOraria" & Codice)
            End If

            DBTran.Commit()
            ' The connection is closed here on success; on the error path the Finally block below
            ' closes it instead.
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing if Open or BeginTransaction failed, and in that case there
            ' is nothing to roll back.
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection but owns the transaction: it begins, commits or rolls
    ''' back, and leaves the connection open. BeginTransaction fails if the connection already has
    ''' an active transaction, so callers that have one must use the four-argument overload.
    ''' </summary>
    Public Function InserisciTestataFasciaOraria(ByRef DBData As OdbcConnection _
                                                 , ByVal Codice As String _
                                                 , ByVal Descrizione As String) As Boolean

        Dim DBTran As OdbcTransaction = Nothing
        Try

            DBTran = DBData.BeginTransaction()

            Dim bOK As Boolean
            bOK = InserisciTestataFasciaOraria(DBData, DBTran, Codice, Descrizione)

            If bOK = False Then
                Throw New Exception("er_InserisciTestataFasciaOraria_" & Codice)
            End If

            DBTran.Commit()

            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the insert inside the caller's transaction and never commits or rolls back itself.
    ''' Returning False leaves that decision to the caller.
    ''' </summary>
    Public Function InserisciTestataFasciaOraria(ByRef DBData As OdbcConnection _
                                                 , ByRef DBDataTran As OdbcTransaction _
                                                 , ByVal Codice As String _
                                                 , ByVal Descrizione As String) As Boolean
        Try

            ' The license check comes before any SQL. If it fails, er_validLicense is logged and
            ' False is returned, which makes the outer overloads roll back.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim strQ As String

            ' The audit columns are fixed: INUSE 0, USERINUSE and PRGINUSE empty, PWDATA set to
            ' the server timestamp, and STATO empty. The five ? placeholders are, in order,
            ' PWUTENTE, PWPROGRAMMA, DITTA, CODICE and DESCRIZIONE.
            strQ = "INSERT INTO dt_accessi_fascia_oraria_head (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, DESCRIZIONE) VALUES"
            strQ = strQ & " (0,'','',CURRENT_TIMESTAMP,?,?, ?, '',"
            strQ = strQ & " ?, "
            strQ = strQ & " ?)"

            Dim cmdInsert As New OdbcCommand(strQ, DBData, DBDataTran)
            ' ODBC ignores the parameter names and binds by position, so these AddWithValue calls
            ' must stay in the same order as the placeholders. Nothing values are sent as empty
            ' strings.
            cmdInsert.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdInsert.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmdInsert.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' Codice and Descrizione pass through Utility.ValidateString with argument 4, and a
            ' Nothing result is stored as an empty string.
            cmdInsert.Parameters.AddWithValue("@CODICE", If(Utility.ValidateString(Codice, 4), ""))
            cmdInsert.Parameters.AddWithValue("@DESCRIZIONE", If(Utility.ValidateString(Descrizione, 4), ""))
            ' Exactly one affected row counts as success; any other count is thrown, logged and
            ' reported as False.
            If cmdInsert.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciFasciaOraria_" & Codice & "_" & Descrizione)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone row insert. It follows the same pattern as the head insert: own connection and
    ''' transaction, commit only when the inner overload returns True.
    ''' </summary>
    Public Function InserisciRigheFasciaOraria(ByVal CodiceFascia As String _
                                               , ByVal Giorno As GiorniSettimana _
                                               , ByVal OraInzio As Integer _
                                               , ByVal OraFine As Integer _
                                               , ByVal MinInizio As Integer _
                                               , ByVal MinFine As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            Dim bOK As Boolean
            bOK = InserisciRigheFasciaOraria(DBData, DBTran, CodiceFascia, Giorno, OraInzio, OraFine, MinInizio, MinFine)

            If bOK = False Then
                Throw New Exception("er_InserisciRigheFasciaOraria_" & CodiceFascia)
            End If

            ' Commit happens only after the inner insert succeeded, so a license failure or a
            ' row-count mismatch leaves no row behind.
            DBTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and owns the transaction; the connection is left open for the
    ''' caller.
    ''' </summary>
    Public Function InserisciRigheFasciaOraria(ByRef DBData As OdbcConnection _
                                               , ByVal CodiceFascia As String _
                                               , ByVal Giorno As GiorniSettimana _
                                               , ByVal OraInzio As Integer _
                                               , ByVal OraFine As Integer _
                                               , ByVal MinInizio As Integer _
                                               , ByVal MinFine As Integer) As Boolean

        Dim DBTran As OdbcTransaction = Nothing
        Try

            DBTran = DBData.BeginTransaction()

            Dim bOK As Boolean
            bOK = InserisciRigheFasciaOraria(DBData, DBTran, CodiceFascia, Giorno, OraInzio, OraFine, MinInizio, MinFine)

            If bOK = False Then
                Throw New Exception("er_InserisciRigheFasciaOraria_" & CodiceFascia)
            End If

            DBTran.Commit()

            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one time-band row in the caller's transaction, with no commit or rollback here.
    ''' </summary>
    Public Function InserisciRigheFasciaOraria(ByRef DBData As OdbcConnection _
                                               , ByRef DBDataTran As OdbcTransaction _
                                               , ByVal CodiceFascia As String _
                                               , ByVal Giorno As GiorniSettimana _
                                               , ByVal OraInzio As Integer _
                                               , ByVal OraFine As Integer _
                                               , ByVal MinInizio As Integer _
                                               , ByVal MinFine As Integer) As Boolean
        Try

            ' With an invalid license the insert is skipped and the method returns False.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim strQ As String

            strQ = "INSERT INTO dt_accessi_fascia_oraria_rows (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICEFASCIA, GIORNO, ORAINIZIO, ORAFINE, MININIZIO, MINFINE) VALUES"
            strQ = strQ & " (0,'','',CURRENT_TIMESTAMP,?,?, ?, '',"
            ' CHIAVE is computed inside the same INSERT. COALESCE(MAX(CHIAVE)+1,1) gives 1 on an
            ' empty table, and 8 when the highest existing key is 7. NEWK is an alias for the
            ' table read by the subquery.
            strQ = strQ & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_accessi_fascia_oraria_rows AS NEWK),"
            strQ = strQ & " ?,"
            ' Giorno and the four hour and minute integers are written straight into the SQL text,
            ' and the enum appears as its numeric value. That leaves only four ? placeholders
            ' needing parameters.
            strQ = strQ & Giorno & ","
            strQ = strQ & OraInzio & ","
            strQ = strQ & OraFine & ","
            strQ = strQ & MinInizio & ","
            ' Hours and minutes are stored as received; this method checks neither their range nor
            ' that the end comes after the start.
            strQ = strQ & MinFine & ")"

            Dim cmdInsert As New OdbcCommand(strQ, DBData, DBDataTran)
            ' Placeholder order is PWUTENTE, PWPROGRAMMA, DITTA, CODICEFASCIA, and these calls
            ' must follow it.
            cmdInsert.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdInsert.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            cmdInsert.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            cmdInsert.Parameters.AddWithValue("@CODICEFASCIA", If(Utility.ValidateString(CodiceFascia, 4), ""))
            ' Any affected-row count other than one is reported as failure; the message includes
            ' the band code and the day.
            If cmdInsert.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigheFasciaOraria_" & CodiceFascia & "_" & Giorno)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Preleva"

    ''' <summary>
    ''' Read-only, so no transaction is opened; Nothing is passed as the transaction to the
    ''' innermost overload.
    ''' </summary>
    Public Function PrelevaTestataFascia(ByVal Codice As String) As TestataFasciaOraria

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The result is assigned to the function name instead of being returned, so the Close
            ' below still runs before the method exits.
            PrelevaTestataFascia = PrelevaTestataFascia(DBData, Nothing, Codice)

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
    ''' Runs on the caller's connection without a transaction and leaves the connection open.
    ''' </summary>
    Public Function PrelevaTestataFascia(ByRef DBdata As OdbcConnection _
                                         , ByVal Codice As String) As TestataFasciaOraria
        Try
            Return PrelevaTestataFascia(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a band head by code, enlisting in the transaction only when one is passed.
    ''' </summary>
    Public Function PrelevaTestataFascia(ByRef DBdata As OdbcConnection _
                                         , ByRef DBdataTran As OdbcTransaction _
                                         , ByVal Codice As String) As TestataFasciaOraria
        Try

            ' CODICE is bound as a parameter; a Nothing code is sent as an empty string.
            Dim strQ As String = "SELECT * FROM dt_accessi_fascia_oraria_head WHERE CODICE = ?"

            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strQ, DBdata)
            Else
                DbCommand = New OdbcCommand(strQ, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            Dim MyDataAdapter As New OdbcDataAdapter(DbCommand)

            Dim Dati As New DataTable
            MyDataAdapter.Fill(Dati)

            ' Starts as a new empty instance, so when no row matches the caller gets an empty
            ' structure, not Nothing. Nothing comes back only after an exception, or when the
            ' mapper itself returned Nothing.
            Dim FasciaOrario As New TestataFasciaOraria
            ' Ciclo tutte le righe
            Dim rowEnumerator As IEnumerator = Dati.Rows.GetEnumerator

            ' If several head rows share the same CODICE, each one overwrites the last, so the
            ' last row read wins.
            While rowEnumerator.MoveNext
                FasciaOrario = RiempiStrutturaTestataFasciaOraria(rowEnumerator)
            End While

            Return FasciaOrario

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone read of one time-band row by its CHIAVE key.
    ''' </summary>
    Public Function PrelevaRigaFasciaOraria(ByVal Chiave As Integer) As RigheFasciaOraria

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            PrelevaRigaFasciaOraria = PrelevaRigaFasciaOraria(DBData, Nothing, Chiave)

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
    ''' Uses the caller's connection with no transaction.
    ''' </summary>
    Public Function PrelevaRigaFasciaOraria(ByRef DBdata As OdbcConnection _
                                            , ByVal Chiave As Integer) As RigheFasciaOraria
        Try
            Return PrelevaRigaFasciaOraria(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function PrelevaRigaFasciaOraria(ByRef DBdata As OdbcConnection _
                                            , ByRef DBdataTran As OdbcTransaction _
                                            , ByVal Chiave As Integer) As RigheFasciaOraria
        Try

            ' The integer key goes directly into the text: for Chiave 12 the query ends with
            ' "CHIAVE = 12", and no parameter is added.
            Dim strQ As String = "SELECT * FROM dt_accessi_fascia_oraria_rows WHERE CHIAVE = " & Chiave

            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strQ, DBdata)
            Else
                DbCommand = New OdbcCommand(strQ, DBdata, DBdataTran)
            End If
            Dim MyDataAdapter As New OdbcDataAdapter(DbCommand)

            Dim Dati As New DataTable
            MyDataAdapter.Fill(Dati)

            ' If no row has this key, an empty RigheFasciaOraria is returned rather than Nothing.
            Dim FasciaOraria As New RigheFasciaOraria
            ' Ciclo tutte le righe
            Dim rowEnumerator As IEnumerator = Dati.Rows.GetEnumerator

            While rowEnumerator.MoveNext
                FasciaOraria = RiempiStrutturaRigheFasciaOraria(rowEnumerator)
            End While

            Return FasciaOraria

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Recupera Lista"

    ''' <summary>
    ''' Returns the rows of one band for one day as an ArrayList, using its own connection.
    ''' </summary>
    Public Function RecuperaListaOrariDaGruppoEGiorno(ByVal CodiceFascia As String _
                                                      , ByVal Giorno As GiorniSettimana) As ArrayList

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaOrariDaGruppoEGiorno = RecuperaListaOrariDaGruppoEGiorno(DBData, Nothing _
                                                                                  , CodiceFascia, Giorno)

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
    ''' Caller's connection, no transaction.
    ''' </summary>
    Public Function RecuperaListaOrariDaGruppoEGiorno(ByRef DBdata As OdbcConnection _
                                                      , ByVal CodiceFascia As String _
                                                      , ByVal Giorno As GiorniSettimana) As ArrayList
        Try
            Return RecuperaListaOrariDaGruppoEGiorno(DBdata, Nothing, CodiceFascia, Giorno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaOrariDaGruppoEGiorno(ByRef DBdata As OdbcConnection _
                                                      , ByRef DBdataTran As OdbcTransaction _
                                                      , ByVal CodiceFascia As String _
                                                      , ByVal Giorno As GiorniSettimana) As ArrayList
        Try


            Dim strQ As String
            ' The day is embedded as its numeric value, while CodiceFascia stays a bound
            ' parameter.
            strQ = "SELECT * FROM dt_accessi_fascia_oraria_rows WHERE CODICEFASCIA = ? AND GIORNO = " & Giorno
            ' ASC applies only to MININIZIO, but ORAINIZIO already sorts ascending by default. For
            ' example, rows at 9:30, 8:45 and 9:00 come back as 8:45, 9:00, 9:30.
            strQ = strQ & " ORDER BY ORAINIZIO, MININIZIO ASC"

            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strQ, DBdata)
            Else
                DbCommand = New OdbcCommand(strQ, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@CODICEFASCIA", If(CodiceFascia, ""))
            Dim MyDataAdapter As New OdbcDataAdapter(DbCommand)

            Dim Dati As New DataTable
            MyDataAdapter.Fill(Dati)

            ' An untyped ArrayList, so callers must cast each element to RigheFasciaOraria. No
            ' match gives an empty list.
            Dim ListaFasceOrarie As New ArrayList
            ' Ciclo tutte le righe
            Dim rowEnumerator As IEnumerator = Dati.Rows.GetEnumerator

            While rowEnumerator.MoveNext
                ListaFasceOrarie.Add(RiempiStrutturaRigheFasciaOraria(rowEnumerator))
            End While

            Return ListaFasceOrarie

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the same job as RecuperaListaOrariDaGruppoEGiorno but without the day filter, and
    ''' returns a typed List(Of RigheFasciaOraria).
    ''' </summary>
    Public Function RecuperaListaOrariDaGruppo(ByVal CodiceFascia As String) As List(Of RigheFasciaOraria)

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaOrariDaGruppo = RecuperaListaOrariDaGruppo(DBData, Nothing _
                                                                    , CodiceFascia)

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
    ''' Caller's connection, no transaction.
    ''' </summary>
    Public Function RecuperaListaOrariDaGruppo(ByRef DBdata As OdbcConnection _
                                               , ByVal CodiceFascia As String) As List(Of RigheFasciaOraria)
        Try
            Return RecuperaListaOrariDaGruppo(DBdata, Nothing, CodiceFascia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaOrariDaGruppo(ByRef DBdata As OdbcConnection _
                                               , ByRef DBdataTran As OdbcTransaction _
                                               , ByVal CodiceFascia As String) As List(Of RigheFasciaOraria)
        Try


            Dim strQ As String
            ' Rows of every day are sorted by time only, so days interleave. For example, Monday
            ' 9:00 and Tuesday 8:00 come out with the Tuesday row first.
            strQ = "SELECT * FROM dt_accessi_fascia_oraria_rows WHERE CODICEFASCIA = ?"
            strQ = strQ & " ORDER BY ORAINIZIO, MININIZIO ASC"

            Dim DbCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCommand = New OdbcCommand(strQ, DBdata)
            Else
                DbCommand = New OdbcCommand(strQ, DBdata, DBdataTran)
            End If
            DbCommand.Parameters.AddWithValue("@CODICEFASCIA", If(CodiceFascia, ""))
            Dim MyDataAdapter As New OdbcDataAdapter(DbCommand)

            Dim Dati As New DataTable
            MyDataAdapter.Fill(Dati)

            ' A typed list; an empty result gives an empty list rather than Nothing.
            Dim ListaFasceOrarie As New List(Of RigheFasciaOraria)
            ' Ciclo tutte le righe
            Dim rowEnumerator As IEnumerator = Dati.Rows.GetEnumerator

            While rowEnumerator.MoveNext
                ListaFasceOrarie.Add(RiempiStrutturaRigheFasciaOraria(rowEnumerator))
            End While

            Return ListaFasceOrarie

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Modifica Fascia Oraria"

    ''' <summary>
    ''' Standalone update of one row identified by Chiave. It opens its own connection and
    ''' transaction and delegates to the overload that takes both.
    ''' </summary>
    Public Function ModificaRigaFasciaOraria(ByVal Chiave As Integer _
                                             , ByVal CodiceFascia As String _
                                             , ByVal Giorno As GiorniSettimana _
                                             , ByVal OraInzio As Integer _
                                             , ByVal OraFine As Integer _
                                             , ByVal MinInizio As Integer _
                                             , ByVal MinFine As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction()

            Dim bOK As Boolean
            bOK = ModificaRigaFasciaOraria(DBData, DBTran, Chiave, CodiceFascia, Giorno, OraInzio, OraFine, MinInizio, MinFine)

            If bOK = False Then
                ' A False result from the inner update becomes an exception so the Catch rolls
                ' back the transaction.
                Throw New Exception("er_ModificaRigaFasciaOraria_" & CodiceFascia)
            End If

            DBTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and owns the transaction, committing only when the inner update
    ''' returns True. The connection is left open.
    ''' </summary>
    Public Function ModificaRigaFasciaOraria(ByRef DBData As OdbcConnection _
                                             , ByVal Chiave As Integer _
                                             , ByVal CodiceFascia As String _
                                             , ByVal Giorno As GiorniSettimana _
                                             , ByVal OraInzio As Integer _
                                             , ByVal OraFine As Integer _
                                             , ByVal MinInizio As Integer _
                                             , ByVal MinFine As Integer) As Boolean

        Dim DBTran As OdbcTransaction = Nothing
        Try

            ' The connection must not already have an active transaction, since a new one is begun
            ' here.
            DBTran = DBData.BeginTransaction()

            Dim bOK As Boolean
            bOK = ModificaRigaFasciaOraria(DBData, DBTran, Chiave, CodiceFascia, Giorno, OraInzio, OraFine, MinInizio, MinFine)

            If bOK = False Then
                Throw New Exception("er_ModificaRigaFasciaOraria_" & CodiceFascia)
            End If

            DBTran.Commit()

            Return True

        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
