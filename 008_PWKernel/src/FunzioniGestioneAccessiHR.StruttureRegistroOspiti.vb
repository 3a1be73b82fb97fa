' Defines the record structures and enums for guest access management, and reads and writes rows
' of the guest access register table dt_accessi_regospiti. Most operations come as overloads that
' build on each other. The outermost one opens its own connection from Login.DBAziendaString and
' starts a transaction. A middle one takes an already open connection. The core one takes the
' connection and transaction and runs the SQL, and the outer ones commit or roll back depending on
' its result. Every method logs exceptions with Utility.LogRecord and turns them into 0, False or
' a default structure. The record-lock helpers mark rows by CODICE and release them by the
' USERINUSE session stamp, the same column that inserts fill with Login.SessionID.
Option Explicit On

Imports System.Data.odbc
Imports System.IO
Imports System.Xml.Serialization
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniGestioneAccessiHR

    Public Structure AbilitazioniAccesso
        Dim CodiceGruppo As String
        Dim CodiciZone As String
        Dim CodiciDispositivi As String
    End Structure

    Public Structure AnagraficaBadgeOspite
        Dim Codice As String
        Dim CodiceHEX As String
        Dim Descrizione As String
        Dim DataInserimento As Integer
        Dim CodiceOspite As String
    End Structure

    Public Structure AnagraficaDispositivo
        Dim Codice As String
        Dim Descrizione As String
        Dim IndirizzoIP As String
        Dim StatoDispositivo As StatoDispositivo
        Dim Seriale As String
        Dim MACAddress As String
    End Structure

    Public Structure AnagraficaGruppiAccesso
        Dim Codice As String
        Dim Descrizione As String
        Dim UsoOspiti As Boolean
    End Structure

    Public Structure AnagraficaOspite
        Dim Codice As String
        Dim Nome As String
        Dim Cognome As String
        Dim Azienda As String
        Dim ValiditaDa As Integer
        Dim ValiditaA As Integer
        Dim Note As String
        Dim UUID As String
        Dim Referente As String
        Dim StatoApprovazione As StatoApprovazione
        Dim ChiaveTicket As Integer
        Dim DataInserimento As Date
        Dim DataApprovazione As Date
        Dim UtenteApprovazione As String
        Dim CodiceBadge As String
        Dim CodiceSede As String
    End Structure

    ''' <summary>
    ''' The numbering runs Sunday = 0 to Saturday = 6, the same as System.DayOfWeek, so a direct
    ''' integer conversion between the two maps each day to the same day.
    ''' </summary>
    Enum GiorniSettimana
        Domenica = 0
        Lunedi = 1
        Martedi = 2
        Mercoledi = 3
        Giovedi = 4
        Venerdi = 5
        Sabato = 6
    End Enum

    Public Structure GruppoDipendenti
        Dim CodiceDipendente As String
        Dim CodiceGruppo As String
    End Structure

    Public Structure LogEvento
        Dim Chiave As Integer
        Dim CodiceDispositivo As String
        Dim ChiaveEvento As Integer
        Dim DataAccesso As Date
        Dim Evento As String
        Dim NomeUtente As String
        Dim UUID As String
        Dim UID As String
    End Structure

    Public Structure OspitiGruppi
        Dim CodiceOspite As String
        Dim CodiceGruppo As String
    End Structure

    ''' <summary>
    ''' Holds one row of dt_accessi_regospiti as built by RiempiStrutturaRegistroOspiti; Chiave is
    ''' the key assigned when the row is inserted.
    ''' </summary>
    Public Structure RegistroAccessiOspiti
        Dim Chiave As Integer
        Dim CodiceBadge As String
        Dim CodiceOspite As String
        Dim CodiceDispositivoIngresso As String
        Dim CodiceDispositivoUscita As String
        Dim DataIngresso As Date
        ''' <summary>
        ''' A default Date (Nothing) here is written to the database as NULL by both insert and
        ''' update, which marks a guest who has not yet exited.
        ''' </summary>
        Dim DataUscita As Date
        Dim CodiceSede As String
    End Structure

    Public Structure RegolaAccesso
        Dim Chiave As Integer
        Dim CodiceGruppo As String
        Dim CodiceZona As String
        Dim CodiceFasciaOraria As String
        Dim ValiditaDa As Integer
        Dim ValiditaA As Integer
    End Structure
    Public Structure RigheFasciaOraria
        Dim Chiave As Integer
        Dim CodiceFascia As String
        Dim Giorno As Integer
        Dim OraInizio As Integer
        Dim OraFine As Integer
        Dim MinutiInizio As Integer
        Dim MinutiFine As Integer
    End Structure

    Public Structure SedeAccesso
        Dim Codice As String
        Dim Descrizione As String
        Dim Provincia As String
        Dim Regione As String
        Dim CodiceArgomento As String
        Dim CodiceTipologia As String
        Dim ListaApprovatori As String
    End Structure
    Public Structure SedeZona
        Dim CodiceSede As String
        Dim CodiceZona As String
    End Structure

    ''' <summary>
    ''' The explicit values fix each member's integer value; reordering or renumbering changes what
    ''' any integer conversion of these members produces.
    ''' </summary>
    Enum StatoApprovazione
        InAttesa = 0
        Confermato = 1
        Rifiutato = 2
    End Enum

    ''' <summary>
    ''' Explicit values, as for StatoApprovazione, keep each member's integer stable.
    ''' </summary>
    Enum StatoDispositivo
        Sconosciuto = 0
        OnLine = 1
        OffLine = 2
    End Enum

    Public Structure TestataFasciaOraria
        Dim Codice As String
        Dim Descrizione As String
    End Structure

    Public Structure TimbratureOspiti
        Dim Chiave As Integer
        Dim Ospite As String
        Dim DataOra As Date
        Dim DataOraTimbr As Date
        Dim Badge As String
        Dim UUID As String
        Dim Gruppo As String
        Dim Zona As String
        Dim RiepilogoRegoleAccesso As String
        Dim TipoTimbratura As String
    End Structure

    Public Structure ZonaAccesso
        Dim Codice As String
        Dim Descrizione As String
        Dim Provincia As String
        Dim Regione As String
    End Structure

    Public Structure ZonaDispositivo
        Dim CodiceDispositivo As String
        Dim CodiceZona As String
    End Structure

#Region "RegistroOspiti"
    ''' <summary>
    ''' Carica un registro ospiti
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="CodiceOspite"></param>
    ''' <param name="DataIngresso"></param>
    ''' <returns></returns>
    Public Function RecuperaRegOspitiDaCodiceDataIngresso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceOspite As String, ByVal DataIngresso As Date) As RegistroAccessiOspiti
        Try
            Dim Sql As String

            ' Keeps rows whose DITTA is empty, NULL or the current company, and excludes any row
            ' with a non-empty STATO.
            Sql = "SELECT * FROM dt_accessi_regospiti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEOSPITE = ?"
            ' The two literals bound one calendar day: an input at 14:30 yields that day's
            ' 00:00:00 as the lower bound and 23:59:59 as the upper bound, so the time of day in
            ' DataIngresso is ignored.
            Sql = Sql & " AND DATAINGRESSO >= '" & DataIngresso.ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "' AND  DATAINGRESSO <= '" & DataIngresso.ToString("yyyy-MM-dd 23:59:59", System.Globalization.CultureInfo.InvariantCulture) & "'"

            Dim cmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBdata)
            Else
                cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC placeholders are positional, so the company value must be added before the
            ' guest code to match the order of the two "?" marks; appending "" turns a Nothing
            ' value into an empty string.
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            cmd.Parameters.AddWithValue("?", CodiceOspite & "")
            Dim myPkAdapt As New OdbcDataAdapter(cmd)
            Dim Tabella As New DataTable
            myPkAdapt.Fill(Tabella)
            Dim MyRec As New RegistroAccessiOspiti
            ' Each row overwrites MyRec, so the last row read is returned; the query has no ORDER
            ' BY, so which of several same-day rows that is depends on the database.
            For Each MyRigaTabella In Tabella.Rows
                MyRec = RiempiStrutturaRegistroOspiti(MyRigaTabella)
            Next
            ' With no matching row the structure keeps its default fields, and Return Nothing in
            ' the Catch yields the same default values for a structure.
            Return MyRec

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained overload: it opens and owns its connection and transaction, and passes on the
    ''' key from the core overload, where 0 means the insert did not succeed.
    ''' </summary>
    Public Function InserisciAccessoRegistroOspiti(ByVal Codicebadge As String, ByVal CodiceOspite As String, ByVal CodiceDispositivoIngresso As String, _
                                                   ByVal CodiceDispositivoUscita As String, ByVal DataIngresso As Date, ByVal DataUscita As Date, ByVal CodiceSede As String) As Integer
        Dim DBDati As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBdataTran = DBDati.BeginTransaction

            Dim RitornoChiave As Integer = InserisciAccessoRegistroOspiti(DBDati, DBdataTran, Codicebadge, CodiceOspite, CodiceDispositivoIngresso, CodiceDispositivoUscita, DataIngresso, DataUscita, CodiceSede)

            DBdataTran.Commit()
            DBDati.Close()

            Return RitornoChiave
        Catch ex As Exception
            ' Rollback runs only if BeginTransaction was reached; a failure while opening the
            ' connection leaves DBdataTran as Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            ' Closes the connection on every path, including when an exception skipped the Close
            ' in the Try block.
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try

    End Function
    ''' <summary>
    ''' Uses the caller's open connection but owns the transaction; the connection is left open for
    ''' the caller.
    ''' </summary>
    Public Function InserisciAccessoRegistroOspiti(ByRef DBdata As OdbcConnection, ByVal Codicebadge As String, ByVal CodiceOspite As String, ByVal CodiceDispositivoIngresso As String, _
                                                   ByVal CodiceDispositivoUscita As String, ByVal DataIngresso As Date, ByVal DataUscita As Date, ByVal CodiceSede As String) As Integer
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            Dim RitornoChiave As Integer = InserisciAccessoRegistroOspiti(DBdata, DBdataTran, Codicebadge, CodiceOspite, CodiceDispositivoIngresso, CodiceDispositivoUscita, DataIngresso, DataUscita, CodiceSede)
            DBdataTran.Commit()
            Return RitornoChiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Core insert: it runs inside the caller's transaction and never commits or rolls back itself.
    ''' </summary>
    Public Function InserisciAccessoRegistroOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codicebadge As String, ByVal CodiceOspite As String, ByVal CodiceDispositivoIngresso As String, _
                                                   ByVal CodiceDispositivoUscita As String, ByVal DataIngresso As Date, ByVal DataUscita As Date, ByVal CodiceSede As String) As Integer
        Try
            ' The exception is caught below, so an invalid license makes the method return 0.
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim Sql As String = "INSERT INTO dt_accessi_regospiti(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICEBADGE,CODICEOSPITE,CODICEDISPOSITIVOINGRESSO,"
            Sql = Sql & "CODICEDISPOSITIVOUSCITA,DATAINGRESSO,DATAUSCITA,CODICESEDE) VALUES"
            ' Bookkeeping columns: INUSE is 0, USERINUSE gets the current session ID (which the
            ' key lookup below relies on), PWDATA is the database time, DITTA is the current
            ' company and STATO is empty.
            Sql = Sql & "(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Utility.ValidateString(Login.Azienda, MatchType.Stringa) & "','',"
            ' The key is computed inside the INSERT: if the highest existing CHIAVE is 41 the new
            ' row gets 42, and on an empty table MAX is NULL, so COALESCE gives 1.
            Sql = Sql & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_accessi_regospiti AS NEWK),"
            Sql = Sql & "'" & Utility.ValidateString(Codicebadge, MatchType.Stringa) & "',"
            Sql = Sql & "'" & Utility.ValidateString(CodiceOspite, MatchType.Stringa) & "',"
            Sql = Sql & "'" & Utility.ValidateString(CodiceDispositivoIngresso, MatchType.Stringa) & "',"
            Sql = Sql & "'" & Utility.ValidateString(CodiceDispositivoUscita, MatchType.Stringa) & "',"
            Sql = Sql & "'" & DataIngresso.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' A default DataUscita is written as NULL; any other value is formatted with invariant
            ' culture as a quoted timestamp.
            Sql = Sql & If(DataUscita = Nothing, "NULL", "'" & DataUscita.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'") & ","
            Sql = Sql & "'" & Utility.ValidateString(CodiceSede, MatchType.Stringa) & "'"
            Sql = Sql & ")"

            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Any affected-row count other than 1 is treated as failure, so the method returns 0.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciAccessoRegistriOspiti")
            End If

            Dim ValoreMax As Integer = 0
            ' The new row carries the table's highest CHIAVE and this session's USERINUSE, so the
            ' maximum key among this session's rows, read in the same transaction, is the key just
            ' inserted.
            Sql = "SELECT MAX(CHIAVE) FROM dt_accessi_regospiti WHERE USERINUSE='" & Login.SessionID & "'"
            cmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' A NULL or missing result concatenated with "" becomes an empty string, which leaves
            ' ValoreMax at 0.
            Dim L1Chiave As String = cmd.ExecuteScalar & ""
            If L1Chiave <> "" Then
                ValoreMax = Integer.Parse(L1Chiave)
            End If
            Return ValoreMax
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Self-contained update. A False from the core overload is turned into an exception so that
    ''' the Catch rolls the transaction back.
    ''' </summary>
    Public Function ModificaAccessoRegistroOspiti(ByVal Chiave As Integer, ByVal Codicebadge As String, ByVal CodiceOspite As String, ByVal CodiceDispositivoIngresso As String, _
                                                  ByVal CodiceDispositivoUscita As String, ByVal DataIngresso As Date, ByVal DataUscita As Date, ByVal CodiceSede As String) As Boolean
        Dim DBDati As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBdataTran = DBDati.BeginTransaction

            If Not ModificaAccessoRegistroOspiti(DBDati, DBdataTran, Chiave, Codicebadge, CodiceOspite, CodiceDispositivoIngresso, CodiceDispositivoUscita, DataIngresso, DataUscita, CodiceSede) Then
                Throw New Exception("er_ModificaAnagraficaDispositivo")
            End If

            DBdataTran.Commit()
            DBDati.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as the self-contained overload, but on the caller's open connection, which it does not
    ''' close.
    ''' </summary>
    Public Function ModificaAccessoRegistroOspiti(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal Codicebadge As String, ByVal CodiceOspite As String, _
                                                  ByVal CodiceDispositivoIngresso As String, ByVal CodiceDispositivoUscita As String, ByVal DataIngresso As Date, _
                                                  ByVal DataUscita As Date, ByVal CodiceSede As String) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction
            If Not ModificaAccessoRegistroOspiti(DBdata, DBdataTran, Chiave, Codicebadge, CodiceOspite, CodiceDispositivoIngresso, CodiceDispositivoUscita, DataIngresso, DataUscita, CodiceSede) Then
                Throw New Exception("er_ModificaAnagraficaDispositivo")
            End If
            DBdataTran.Commit()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Core update inside the caller's transaction. It rewrites every data column and the PW audit
    ''' columns, and leaves DITTA, STATO, INUSE and USERINUSE unchanged.
    ''' </summary>
    Public Function ModificaAccessoRegistroOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Codicebadge As String, ByVal CodiceOspite As String, ByVal CodiceDispositivoIngresso As String, _
                                                  ByVal CodiceDispositivoUscita As String, ByVal DataIngresso As Date, ByVal DataUscita As Date, ByVal CodiceSede As String) As Boolean
        Try
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim Sql As String = "UPDATE dt_accessi_regospiti SET"
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql = Sql & " CODICEBADGE = '" & Utility.ValidateString(Codicebadge, MatchType.Stringa) & "',"
            Sql = Sql & " CODICEOSPITE = '" & Utility.ValidateString(CodiceOspite, MatchType.Stringa) & "',"
            Sql = Sql & " CODICEDISPOSITIVOINGRESSO = '" & Utility.ValidateString(CodiceDispositivoIngresso, MatchType.Stringa) & "',"
            Sql = Sql & " CODICEDISPOSITIVOUSCITA = '" & Utility.ValidateString(CodiceDispositivoUscita, MatchType.Stringa) & "',"
            Sql = Sql & " DATAINGRESSO = '" & DataIngresso.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Sql = Sql & " DATAUSCITA = " & If(DataUscita = Nothing, "NULL", "'" & DataUscita.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'") & ","
            Sql = Sql & " CODICESEDE = '" & Utility.ValidateString(CodiceSede, MatchType.Stringa) & "'"
            ' Chiave is an Integer, so it is concatenated without quotes.
            Sql = Sql & " WHERE CHIAVE = " & Chiave

            Dim cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' A key that matches no row gives 0 affected rows, which is reported as False.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AccessoRegistriOspiti")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chiave is taken as a string and passed on unchanged; a False from the core overload becomes
    ''' an exception so the transaction is rolled back.
    ''' </summary>
    Public Function EliminaAccessoRegistroOspiti(ByVal Chiave As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaAccessoRegistroOspiti(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaAccessoRegistroOspiti_" & Chiave)
            End If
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
    ''' Core delete inside the caller's transaction; success requires Utility.DeleteRecord to report
    ''' exactly one removed row.
    ''' </summary>
    Public Function EliminaAccessoRegistroOspiti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As String) As Boolean
        Try
            If Login.validLicense = False Then
                Throw New Exception("er_validLicense")
            End If

            Dim Cmd As New Specialized.StringCollection
            ' The key is compared as a quoted string literal, matching the String parameter type.
            Cmd.Add("CHIAVE='" & Utility.ValidateString(Chiave, MatchType.Stringa) & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_regospiti", Cmd, True) <> 1 Then
                Throw New Exception("er_EliminaAnagraficaOspite_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and runs the read with no transaction; the result is the default
    ''' structure when the guest has no rows or an error occurs.
    ''' </summary>
    Public Function RecuperaUltimoAccessoOspite(ByVal CodiceOspite As String) As RegistroAccessiOspiti
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim MyRec As RegistroAccessiOspiti = RecuperaUltimoAccessoOspite(DbData, Nothing, CodiceOspite)
            DbData.Close()

            Return MyRec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaUltimoAccessoOspite(ByRef DBdata As OdbcConnection, ByVal CodiceOspite As String) As RegistroAccessiOspiti
        Try
            Return RecuperaUltimoAccessoOspite(DBdata, Nothing, CodiceOspite)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' When DBDataTran is Nothing the command is created without a transaction; otherwise it joins
    ''' the given one.
    ''' </summary>
    Public Function RecuperaUltimoAccessoOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceOspite As String) As RegistroAccessiOspiti
        Try
            Dim Sql As String

            Sql = "SELECT * FROM dt_accessi_regospiti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICEOSPITE = ?"
            ' Descending order puts the most recent entry first.
            Sql = Sql & " ORDER BY DATAINGRESSO DESC"

            Dim cmd As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                cmd = New OdbcCommand(Sql, DBData)
            Else
                cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            cmd.Parameters.AddWithValue("?", CodiceOspite & "")

            Dim myPkAdapt As New OdbcDataAdapter(cmd)

            Dim Tabella As New DataTable
            myPkAdapt.Fill(Tabella)

            Dim MyRec As New RegistroAccessiOspiti
            For Each MyRigaTabella In Tabella.Rows
                MyRec = RiempiStrutturaRegistroOspiti(MyRigaTabella)
                ' Only the first row, the latest DATAINGRESSO, is used; the rest of the filled
                ' table is ignored.
                Exit For
            Next

            Return MyRec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Utility"
    ''' <summary>
    ''' Rimuove i record bloccati dall'utente corrente.
    ''' </summary>
    ''' <returns></returns>
    Public Function SbloccaRecord(ByVal SbloccaInteroLogin As Boolean, ByVal Nometabella As String, Optional SessionID As String = "SessionID") As Boolean
        ' Self-contained unlock. A False from the core overload is turned into an exception so the
        ' transaction is rolled back.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not SbloccaRecord(DBData, DBDataTran, SbloccaInteroLogin, Nometabella, SessionID) Then
                Throw New Exception("er_SbloccaRecordMagazzino")
            End If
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

    ''' <summary>
    ''' Rilascia i record bloccati dall'utente corrente.
    ''' </summary>
    ''' <returns></returns>
    Public Function SbloccaRecord(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, ByVal Nometabella As String, Optional SessionID As String = "SessionID") As Boolean
        Try
            Dim FiltroTabella As New Specialized.StringCollection
            ' Whole-login mode matches USERINUSE values that start with Login.IDLogin, covering
            ' every session stamp with that prefix rather than only the current one.
            If SbloccaInteroLogin Then
                FiltroTabella.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the parameter's default and acts as a marker meaning
                ' "use the current Login.SessionID"; any other value is used as the session to
                ' release.
                If SessionID = "SessionID" Then
                    FiltroTabella.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    FiltroTabella.Add("USERINUSE='" & Utility.ValidateString(SessionID, MatchType.Stringa) & "'")
                End If
            End If
            ' This is the same Utility.DBRecordLock call that BloccaRecord makes, with False
            ' instead of True in the fifth argument.
            If Utility.DBRecordLock(DBdata, DBdataTran, Nometabella, FiltroTabella, False, "SessionID", "GestioneAccessiHR", True) = False Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce a database  un record che non deve essere accessibile in scrittura da altri utenti fino alla chiusura della maschera di gestione.
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <param name="Tabella"></param>
    ''' <returns></returns>
    Public Function BloccaRecord(ByVal Codice As String, ByVal Tabella As String) As Boolean
        ' Self-contained lock. A False from the core overload is turned into an exception so the
        ' transaction is rolled back.
        Dim DBDati As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBdataTran = DBDati.BeginTransaction

            If Not BloccaRecord(DBDati, DBdataTran, Codice, Tabella) Then
                Throw New Exception("er_BloccaRecord")
            End If

            DBdataTran.Commit()
            DBDati.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce a database  un record che non deve essere accessibile in scrittura da altri utenti fino alla chiusura della maschera di gestione.
    ''' </summary>
    ''' <param name="Codice"></param>
    ''' <param name="Tabella"></param>
    ''' <returns></returns>
    Public Function BloccaRecord(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Tabella As String) As Boolean
        ' Core lock inside the caller's transaction; the row is identified only by its CODICE
        ' column in the given table.
        Try
            Dim Cmd As New Specialized.StringCollection

            Cmd.Add("CODICE='" & Utility.ValidateString(Codice, MatchType.Stringa) & "'")
            Dim RecordLock As RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Cmd, Tabella, True)
            ' A lock is written only when Utility.IsDBRecordLock reports none; if a lock is
            ' already reported, nothing is written and the method still returns True.
            If Not RecordLock.isLock Then
                If Utility.DBRecordLock(DBdata, DBdataTran, Tabella, Cmd, True, "SessionID", "GestioneAccessiHR", True) = False Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
