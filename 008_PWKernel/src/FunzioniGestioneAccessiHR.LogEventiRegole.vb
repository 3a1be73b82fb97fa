' Reads and writes the access-control tables of the company database over ODBC: group permissions
' (zones and devices), access event log entries, the list of event filter codes, and access rules.
' Most operations come as three overloads. The outermost opens its own connection from
' Login.DBAziendaString, the middle one takes a connection the caller has already opened, and the
' innermost takes a connection plus an optional transaction and runs the SQL. Each outer overload
' delegates inward, and write overloads begin, commit or roll back a transaction around the
' innermost call. Every method catches its own exceptions, logs them through Utility.LogRecord
' with Login.Utente, and returns Nothing or False instead of throwing.
Imports System.Runtime.CompilerServices
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Xml.XPath
Imports System.Data.Odbc
Imports System.Web.HttpUtility
Partial Public Class FunzioniGestioneAccessiHR


#Region "Gestione Accessi"

    ''' <summary>
    ''' Opens a private connection and passes a Nothing transaction, so the innermost overload
    ''' builds its command without one. Returns Nothing both when no row matches and when any step
    ''' fails.
    ''' </summary>
    Public Function RecuperaAbilitazioniAccesso(ByVal CodiceGruppo As String) As AbilitazioniAccesso
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing
            Dim Result = RecuperaAbilitazioniAccesso(DBdata, DBdataTran, CodiceGruppo)

            DBdata.Close()
            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the connection, which must already be open. It is neither opened nor closed
    ''' here.
    ''' </summary>
    Public Function RecuperaAbilitazioniAccesso(ByRef DBdata As OdbcConnection, ByVal Codicegruppo As String) As AbilitazioniAccesso
        Try
            Return RecuperaAbilitazioniAccesso(DBdata, Nothing, Codicegruppo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the enabled zones and devices for one group code. Rows count only if their company
    ''' column is empty, null or equal to Login.Azienda, and their status is empty or null. If
    ''' several rows match, each one overwrites the previous result, so the last row read is
    ''' returned. With no match the result stays Nothing.
    ''' </summary>
    Public Function RecuperaAbilitazioniAccesso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codicegruppo As String) As AbilitazioniAccesso
        Try
            Dim strSQL As String
            Dim DBCommand As OdbcCommand
            Dim Risultato As AbilitazioniAccesso = Nothing

            ' ODBC binds "?" placeholders by position and ignores the "@DITTA" name given below. A
            ' Nothing company is bound as an empty string, so in that case only rows with a null
            ' or empty DITTA match.
            strSQL = "SELECT * FROM dt_accessi_abilitazione WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            strSQL &= " AND CODICEGRUPPO ='" & Utility.ValidateString(Codicegruppo, MatchType.SQL) & "'"
            If DBdataTran Is Nothing Then DBCommand = New OdbcCommand(strSQL, DBdata) Else DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim Adattatore As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            Adattatore.Fill(RigheDati)
            Dim Enumeratore As IEnumerator = RigheDati.Rows.GetEnumerator()
            ' Each pass replaces Risultato. For example, two matching rows yield only the second
            ' row's values.
            While Enumeratore.MoveNext()
                Risultato = RiempiStrutturaAbilitazioniAccesso(Enumeratore)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Current is an Object, so the column lookups are late-bound on the underlying DataRow. If any
    ''' read fails, the error is logged and Nothing is returned, and the calling loop stores that
    ''' Nothing as its result.
    ''' </summary>
    Private Function RiempiStrutturaAbilitazioniAccesso(ByVal RigheDati As IEnumerator) As AbilitazioniAccesso
        Try
            Dim Risultato As New AbilitazioniAccesso
            Risultato.CodiceGruppo = RigheDati.Current("CODICEGRUPPO")
            Risultato.CodiciZone = RigheDati.Current("CODICEZONA")
            Risultato.CodiciDispositivi = RigheDati.Current("CODICEDISPOSITIVO")
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the eight columns of an event row, including both the table's own key CHIAVE and the
    ''' caller-supplied CHIAVEEVENTO, onto a LogEvento.
    ''' </summary>
    Private Function RiempiStrutturaLogEvento(ByVal RigheDati As IEnumerator) As LogEvento
        Try
            Dim Risultato As New LogEvento
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            Risultato.CodiceDispositivo = RigheDati.Current("CODICEDISPOSITIVO")
            Risultato.DataAccesso = RigheDati.Current("DATAACCESSO")
            Risultato.Evento = RigheDati.Current("EVENTO")
            Risultato.NomeUtente = RigheDati.Current("NOMEUTENTE")
            Risultato.UUID = RigheDati.Current("UUID")
            Risultato.UID = RigheDati.Current("UID")
            Risultato.ChiaveEvento = RigheDati.Current("CHIAVEEVENTO")

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the key lookup and the insert in one transaction on a private connection. The inner
    ''' overload reports failure by returning False rather than throwing, so in that case this code
    ''' still reaches Commit and returns False.
    ''' </summary>
    Public Function InserisciLogEvento(ChiaveEvento As Integer, CodiceDispositivo As String, DataAccesso As Date, Evento As String, NomeUtente As String, UUID As String, ByVal UID As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Boolean = InserisciLogEvento(DBdata, DBdataTran, ChiaveEvento, CodiceDispositivo, DataAccesso, Evento, NomeUtente, UUID, UID)
            DBdataTran.Commit()
            DBdata.Close()
            Return Risultato

        Catch ex As Exception
            ' The transaction is Nothing if Open or BeginTransaction threw, so rollback is
            ' attempted only when one was started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection whenever Open succeeded but a later step threw before the
            ' explicit Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts its own transaction on the caller's open connection. An ODBC connection allows only
    ''' one pending transaction, so a call made while one is already active fails at
    ''' BeginTransaction, is logged, and returns False. The connection is left open for the caller.
    ''' </summary>
    Public Function InserisciLogEvento(ByRef DBdata As OdbcConnection, ChiaveEvento As Integer, CodiceDispositivo As String, DataAccesso As Date, Evento As String, NomeUtente As String, UUID As String, ByVal UID As String) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Boolean = InserisciLogEvento(DBdata, DBdataTran, ChiaveEvento, CodiceDispositivo, DataAccesso, Evento, NomeUtente, UUID, UID)
            DBdataTran.Commit()

            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refuses to write without a valid license. It then derives the next key and inserts one event
    ''' row inside the given transaction, which may be Nothing.
    ''' </summary>
    Public Function InserisciLogEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveEvento As Integer, CodiceDispositivo As String, DataAccesso As Date, Evento As String, NomeUtente As String, UUID As String, ByVal UID As String) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim Risultato As Boolean = False
            ' COALESCE turns the MAX of an empty table into 1. Otherwise the key is one above the
            ' highest key, e.g. existing keys up to 41 give 42.
            Dim strSQL As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_accessi_eventi"
            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer here.
            Dim Chiave As Integer = DBCommand.ExecuteScalar()
            If Chiave <= 0 Then Throw New Exception("er_new Chiave")

            ' The column list and the VALUES list must stay aligned. INUSE is 0, USERINUSE,
            ' PRGINUSE and STATO are empty, PWDATA is the server timestamp, DITTA is
            ' Login.Azienda, and the two "?" placeholders take PWUTENTE then PWPROGRAMMA.
            strSQL = "INSERT INTO dt_accessi_eventi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICEDISPOSITIVO, DATAACCESSO, EVENTO, NOMEUTENTE, UUID, CHIAVEEVENTO, UID) VALUES "
            strSQL &= "(0,'','',CURRENT_TIMESTAMP,?,?,'" & Utility.ValidateString(Login.Azienda, MatchType.SQL) & "','',"
            ' Chiave is the key just computed. It is written unquoted, as a number.
            strSQL &= Utility.ValidateString(Chiave, MatchType.SQL) & ","
            strSQL &= "'" & Utility.ValidateString(CodiceDispositivo, MatchType.SQL) & "',"
            ' Uses the invariant culture, so the date text always has the form four-digit year,
            ' month, day separated by slashes, then the time in 24-hour format, whatever the
            ' current culture is.
            strSQL &= "'" & DataAccesso.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL &= "'" & Utility.ValidateString(Evento, MatchType.SQL) & "',"
            strSQL &= "'" & Utility.ValidateString(NomeUtente, MatchType.SQL) & "',"
            strSQL &= "'" & Utility.ValidateString(UUID, MatchType.SQL) & "',"
            ' ChiaveEvento is the caller's own event key and is stored separately from CHIAVE.
            strSQL &= Utility.ValidateString(ChiaveEvento, MatchType.SQL) & ","
            strSQL &= "'" & Utility.ValidateString(UID, MatchType.SQL) & "')"
            DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' These two parameters must be added in the same order as their placeholders appear in
            ' the VALUES list. A Nothing user or program name is stored as an empty string.
            DBCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Success means exactly one affected row. Any other count is turned into an exception,
            ' which is logged and reported as False.
            Risultato = (DBCommand.ExecuteNonQuery() = 1)
            If Not Risultato Then Throw New Exception("er_Inserisci_LogEvento")
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up an event by the table key CHIAVE. Despite the argument's name, its value is matched
    ''' against CHIAVE, not CHIAVEEVENTO.
    ''' </summary>
    Public Function PrelevaLogEvento(ChiaveEvento As Integer) As LogEvento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As LogEvento = PrelevaLogEvento(DBdata, DBdataTran, ChiaveEvento)
            DBdata.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function PrelevaLogEvento(ByRef DBdata As OdbcConnection, ChiaveEvento As Integer) As LogEvento
        Try

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As LogEvento = PrelevaLogEvento(DBdata, DBdataTran, ChiaveEvento)

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The integer key is concatenated directly into the SQL. If several rows share the key, the
    ''' last one read is returned. With no row the result is Nothing.
    ''' </summary>
    Public Function PrelevaLogEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As LogEvento
        Try
            Dim strSQL As String
            Dim DBCommand As OdbcCommand
            strSQL = "SELECT * FROM dt_accessi_eventi WHERE CHIAVE = " & Chiave & ";"
            If DBdataTran Is Nothing Then DBCommand = New OdbcCommand(strSQL, DBdata) Else DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim Adattatore As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            Adattatore.Fill(RigheDati)
            Dim Risultato As LogEvento = Nothing
            Dim Enumeratore As IEnumerator = RigheDati.Rows.GetEnumerator()
            While Enumeratore.MoveNext()
                Risultato = RiempiStrutturaLogEvento(Enumeratore)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike PrelevaLogEvento, this matches the caller's event key column CHIAVEEVENTO together
    ''' with a device code.
    ''' </summary>
    Public Function RecuperaLogEvento(ChiaveEvento As Integer, CodiceDispositivo As String) As LogEvento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As LogEvento = RecuperaLogEvento(DBdata, DBdataTran, ChiaveEvento, CodiceDispositivo)
            DBdata.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaLogEvento(ByRef DBdata As OdbcConnection, ChiaveEvento As Integer, CodiceDispositivo As String) As LogEvento
        Try

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As LogEvento = RecuperaLogEvento(DBdata, DBdataTran, ChiaveEvento, CodiceDispositivo)

            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The event key is inlined as an integer, while the device code is bound to the single "?"
    ''' placeholder. A Nothing device code becomes an empty string, so only rows with an empty code
    ''' match. When several rows match, the last one read is returned.
    ''' </summary>
    Public Function RecuperaLogEvento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveEvento As Integer, CodiceDispositivo As String) As LogEvento
        Try
            Dim strSQL As String
            Dim DBCommand As OdbcCommand

            strSQL = "SELECT * FROM dt_accessi_eventi WHERE CHIAVEEVENTO = " & ChiaveEvento & " AND CODICEDISPOSITIVO = ?;"

            If DBdataTran Is Nothing Then DBCommand = New OdbcCommand(strSQL, DBdata) Else DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@CODICEDISPOSITIVO", If(CodiceDispositivo, ""))
            Dim Adattatore As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            Adattatore.Fill(RigheDati)
            Dim Risultato As LogEvento = Nothing
            Dim Enumeratore As IEnumerator = RigheDati.Rows.GetEnumerator()
            While Enumeratore.MoveNext()
                Risultato = RiempiStrutturaLogEvento(Enumeratore)
            End While
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the filter codes as one comma-separated string from a private connection. An empty
    ''' string means no codes, and Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaFiltriEventi() As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As String = RecuperaFiltriEventi(DBdata, DBdataTran)
            DBdata.Close()
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaFiltriEventi(ByRef DBdata As OdbcConnection) As String
        Try

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Risultato As String = RecuperaFiltriEventi(DBdata, DBdataTran)


            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Excludes rows whose STATO is 'A'. Under standard SQL comparison rules, rows with a null
    ''' STATO also fail the "&lt;&gt; 'A'" test and are excluded.
    ''' </summary>
    Public Function RecuperaFiltriEventi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As String
        Try
            Dim strSQL As String
            Dim DBCommand As OdbcCommand

            strSQL = "SELECT * FROM an_accessi_eventi WHERE STATO <> 'A';"

            If DBdataTran Is Nothing Then DBCommand = New OdbcCommand(strSQL, DBdata) Else DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim Adattatore As New OdbcDataAdapter(DBCommand)
            Dim RigheDati As New DataTable
            Adattatore.Fill(RigheDati)

            Dim Risultato As String = ""
            Dim Enumeratore As IEnumerator = RigheDati.Rows.GetEnumerator()
            While Enumeratore.MoveNext()
                ' Appends each code followed by a comma. For example, codes E1 and E2 build
                ' "E1,E2," before the trailing separator is removed.
                Risultato &= Enumeratore.Current("CODICE") & ","
            End While
            ' The check skips trimming when no rows were read, leaving an empty string.
            If Risultato.EndsWith(",") Then
                Risultato = Risultato.TrimEnd(","c)
            End If
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the six rule columns, including the validity bounds, onto a RegolaAccesso.
    ''' </summary>
    Private Function RiempiStrutturaRegoleAccesso(ByVal RigheDati As IEnumerator) As RegolaAccesso
        Try
            Dim Risultato As New RegolaAccesso
            Risultato.Chiave = RigheDati.Current("CHIAVE")
            Risultato.CodiceGruppo = RigheDati.Current("CODICEGRUPPO")
            Risultato.CodiceZona = RigheDati.Current("CODICEZONA")
            Risultato.CodiceFasciaOraria = RigheDati.Current("CODICEFASCIAORARIA")
            Risultato.ValiditaDa = RigheDati.Current("VALIDITADA")
            Risultato.ValiditaA = RigheDati.Current("VALIDITAA")
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and wraps the insert in its own transaction. The commit follows
    ''' even when the inner overload returned False, as in InserisciLogEvento.
    ''' </summary>
    Public Function InserisciRegolaAccesso(CodiceGruppo As String, CodiceZona As String, CodiceFasciaOraria As String, DataValiditaDA As Integer, DataValiditaA As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Boolean = InserisciRegolaAccesso(DBdata, DBdataTran, CodiceGruppo, CodiceZona, CodiceFasciaOraria, DataValiditaDA, DataValiditaA)
            DBdataTran.Commit()
            DBdata.Close()
            Return Risultato

        Catch ex As Exception
            ' Rollback is attempted only if a transaction was actually started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Begins and commits its own transaction on the caller's open connection, so that connection
    ''' must not already have one pending.
    ''' </summary>
    Public Function InserisciRegolaAccesso(ByRef DBdata As OdbcConnection, CodiceGruppo As String, CodiceZona As String, CodiceFasciaOraria As String, DataValiditaDA As Integer, DataValiditaA As Integer) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdataTran = DBdata.BeginTransaction
            Dim Risultato As Boolean = InserisciRegolaAccesso(DBdata, DBdataTran, CodiceGruppo, CodiceZona, CodiceFasciaOraria, DataValiditaDA, DataValiditaA)
            DBdataTran.Commit()

            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Requires a valid license, then inserts one rule in a single statement that computes its own
    ''' key. Returns True only if exactly one row was written. Every other outcome is logged and
    ''' reported as False.
    ''' </summary>
    Public Function InserisciRegolaAccesso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodiceGruppo As String, CodiceZona As String, CodiceFasciaOraria As String, DataValiditaDA As Integer, DataValiditaA As Integer) As Boolean
        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")
            Dim strSQL As String
            ' As with the event insert, the two "?" placeholders bind PWUTENTE and PWPROGRAMMA by
            ' position, in the order the parameters are added below.
            strSQL = "INSERT INTO dt_accessi_regole (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEGRUPPO,CODICEZONA,CODICEFASCIAORARIA,VALIDITADA,VALIDITAA) VALUES"
            strSQL &= "(0,'','',CURRENT_TIMESTAMP,?,?,'" & Utility.ValidateString(Login.Azienda, MatchType.SQL) & "','',"
            ' The key comes from a subquery inside the INSERT, aliased NEWK, rather than from a
            ' separate query. On an empty table it yields 1.
            strSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_accessi_regole AS NEWK),"
            strSQL &= "'" & Utility.ValidateString(CodiceGruppo, MatchType.SQL) & "',"
            strSQL &= "'" & Utility.ValidateString(CodiceZona, MatchType.SQL) & "',"
            strSQL &= "'" & Utility.ValidateString(CodiceFasciaOraria, MatchType.SQL) & "',"
            ' The two validity bounds are Integers but are written inside quotes, so the database
            ' converts the text to the column type.
            strSQL &= "'" & Utility.ValidateString(DataValiditaDA, MatchType.SQL) & "',"
            strSQL &= "'" & Utility.ValidateString(DataValiditaA, MatchType.SQL) & "'"
            strSQL &= ")"
            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            Dim Risultato As Boolean = (DBCommand.ExecuteNonQuery() = 1)
            If Not Risultato Then Throw New Exception("er_InserisciRegolaAccesso")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates a rule in its own transaction. Unlike the insert wrappers, a False result from the
    ''' inner overload is turned into an exception here, so the change is rolled back and False is
    ''' returned. True is returned only after the commit.
    ''' </summary>
    Public Function ModificaRegolaAccesso(ByVal Chiave As Integer, CodiceGruppo As String, CodiceZona As String, CodiceFasciaOraria As String, DataValiditaDA As Integer, DataValiditaA As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaRegolaAccesso(DBdata, DBdataTran, Chiave, CodiceGruppo, CodiceZona, CodiceFasciaOraria, DataValiditaDA, DataValiditaA) Then Throw New Exception("er_ModificaAnagraficaDispositivo")
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection if it is still open after a failure between Open and the
            ' explicit Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region

End Class
