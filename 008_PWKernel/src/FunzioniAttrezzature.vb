' Reads and writes the rows of table an_attr_anco, and reads rows of table an_attr_esco, over
' ODBC, filtering every shown query on the company code from the login. Each operation is layered.
' An outer overload opens its own connection from the login's connection string, and for writes it
' also begins a transaction. It then delegates to an overload that takes the caller's connection
' and optional transaction and runs the SQL. Private fill helpers map the current row of a DataRow
' enumerator onto the result object. Every function catches its own exceptions, logs them with the
' user name through the shared Utility object, and reports failure as Nothing or False rather than
' throwing.
Imports System.Data.Odbc
Imports System.IO

Partial Public Class FunzioniAttrezzature

#Region " Variabili"

    ''' <summary>
    ''' Login data used by every method: the company code goes into each WHERE or INSERT, the user
    ''' name is stamped on written rows and on log entries, and the connection string is used by the
    ''' outer overloads.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper that every method uses to escape string values in SQL text, to log caught exceptions
    ''' and to run deletes.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

#End Region

#Region " Costruttore"

    ''' <summary>
    ''' Both fields are set here and never reassigned, so every call on this instance works for the
    ''' same company and user.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#End Region

#Region " Metodi Privati"

    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext successfully. Any failure while reading a column is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAnalisiControlloAttrezzatura(ByVal RigheDati As IEnumerator) As AnalisiControlloAttrezzatura
        Try

            Dim Analisi As AnalisiControlloAttrezzatura = Nothing
            Analisi.Codice = RigheDati.Current("CODICE")
            Analisi.Descrizione = RigheDati.Current("DESCRIZIONE")
            Analisi.TipoAnalisi = RigheDati.Current("TIPOANALISI")
            ' The one-letter codes are the same ones the insert and update methods write. A code
            ' outside these letters matches no case and leaves TipoRilevazione unassigned.
            Select Case RigheDati.Current("TIPORILEVAZIONE")
                Case "D" : Analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Descrittiva
                Case "B" : Analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Booleana
                Case "S" : Analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Selezione
                Case "N" : Analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Numerica
                Case "T" : Analisi.TipoRilevazione = FunzioniControlloQualita.TipoRilevazione.Temporale
            End Select
            ' Same letter-to-enum mapping as the writers use, for example "C" reads back as
            ' CompresoTra. An unlisted code leaves TipoConfronto unassigned.
            Select Case RigheDati.Current("TIPOCONFRONTO")
                Case "=" : Analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Uguale
                Case ">" : Analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Maggiore
                Case "<" : Analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.Minore
                Case "C" : Analisi.TipoConfronto = FunzioniControlloQualita.TipoConfronto.CompresoTra
            End Select
            Analisi.UM = RigheDati.Current("UM")
            Analisi.NumeroDecimali = RigheDati.Current("NUMERODECIMALI")
            Analisi.ValoriPredefiniti = RigheDati.Current("VALORIPREDEFINITI")
            Analisi.Laboratorio = RigheDati.Current("LABORATORIO")
            Analisi.Strumento = RigheDati.Current("STRUMENTO")
            Analisi.LivelloAnalisi = RigheDati.Current("LIVELLOANALISI")
            Analisi.Note = RigheDati.Current("NOTE")
            Return Analisi

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region " Metodi Pubblici"

#Region " Analisi controlli"

    ''' <summary>
    ''' Convenience overload that owns its connection. It opens the connection, delegates with no
    ''' transaction, and the Finally closes it whether the lookup succeeded or failed.
    ''' </summary>
    Public Function RecuperaAnalisiControlloAttrezzatura(ByVal CodiceAnalisi As String) As AnalisiControlloAttrezzatura
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The Return value is computed before the Finally runs, so the connection is closed
            ' only after the row has been read.
            Return RecuperaAnalisiControlloAttrezzatura(DBdata, Nothing, CodiceAnalisi)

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
    ''' Uses a connection the caller has already opened and leaves it open. No transaction is
    ''' attached.
    ''' </summary>
    Public Function RecuperaAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByVal CodiceAnalisi As String) As AnalisiControlloAttrezzatura
        Try

            Return RecuperaAnalisiControlloAttrezzatura(DBdata, Nothing, CodiceAnalisi)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core lookup. Both the company and the code must match. A Nothing code is turned into an
    ''' empty string before escaping, so it searches for CODICE='' instead of failing.
    ''' </summary>
    Public Function RecuperaAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceAnalisi As String) As AnalisiControlloAttrezzatura
        Try

            Dim Analisi As AnalisiControlloAttrezzatura = Nothing
            Dim Comando As String = "SELECT * FROM an_attr_anco WHERE DITTA='" & Login.Azienda & "'"
            Comando &= " AND CODICE='" & Utility.ValidateString(If(CodiceAnalisi, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim comm As OdbcCommand = Nothing
            ' The transaction is attached only when one is supplied, which lets the same method
            ' read uncommitted rows inside a caller's transaction.
            If DBdataTran Is Nothing Then
                comm = New OdbcCommand(Comando, DBdata)
            Else
                comm = New OdbcCommand(Comando, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(comm)
            Dim dt As New DataTable
            da.Fill(dt)

            ' If the query returns no rows, Analisi stays Nothing and that is returned. If it
            ' returns several, each one is mapped in turn and only the last survives.
            Dim oEnum As IEnumerator = dt.Rows.GetEnumerator
            While oEnum.MoveNext = True
                Analisi = RiempiStrutturaAnalisiControlloAttrezzatura(oEnum)
            End While

            Return Analisi

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained insert. It opens a connection, begins a transaction, and commits only if the
    ''' inner insert reports success. Otherwise it rolls back and returns False.
    ''' </summary>
    Public Function InserisciAnalisiControlloAttrezzatura(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure as False rather than throwing. The exception
            ' turns that False into a jump to the Catch so the rollback runs.
            If Not InserisciAnalisiControlloAttrezzatura(DBdata, DBdataTran, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note) Then
                Throw New Exception("er_InserisciAnalisiControlloAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Covers every failure path. After a successful commit the connection is already
            ' closed and this check skips the second Close.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserts one record on the caller's connection and transaction without committing. Committing
    ''' or rolling back is left to the caller.
    ''' </summary>
    Public Function InserisciAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String) As Boolean

        Try
            ' The lock and audit columns are filled with fixed values: INUSE 0, USERINUSE,
            ' PRGINUSE, PWPROGRAMMA and STATO empty, and PWUTENTE set to the current user.
            Dim Comando As String = "INSERT INTO an_attr_anco (INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Comando &= "CODICE,DESCRIZIONE,TIPOANALISI,TIPORILEVAZIONE,TIPOCONFRONTO,UM,NUMERODECIMALI,VALORIPREDEFINITI,LABORATORIO,STRUMENTO,LIVELLOANALISI,NOTE)"
            Comando &= " VALUES(0,'','','" & Login.Utente & "','','" & Login.Azienda & "','',"
            ' Codice, Descrizione and TipoAnalisi are escaped without the Nothing-to-empty
            ' fallback used for the later optional fields.
            Comando &= "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= "'" & Utility.ValidateString(TipoAnalisi, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' The enum is written as the same letter RiempiStrutturaAnalisiControlloAttrezzatura
            ' reads back. For example, Numerica with CompresoTra adds 'N','C' to the value list. A
            ' value outside these cases appends nothing, the value count no longer matches the
            ' column list, and the statement fails with False.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva : Comando &= "'D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana : Comando &= "'B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione : Comando &= "'S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica : Comando &= "'N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale : Comando &= "'T',"
            End Select
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale : Comando &= "'=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore : Comando &= "'>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore : Comando &= "'<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra : Comando &= "'C',"
            End Select
            Comando &= "'" & Utility.ValidateString(If(UM, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' Integer appended unquoted. For example, 2 produces "2," in the VALUES list.
            Comando &= NumeroDecimali & ","
            Comando &= "'" & Utility.ValidateString(If(ValoriPredefiniti, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= "'" & Utility.ValidateString(If(Laboratorio, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= "'" & Utility.ValidateString(If(Strumento, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= "'" & Utility.ValidateString(If(LivelloAnalisi, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= "'" & Utility.ValidateString(If(Note, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "')"
            Dim Comm As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Exactly one row must be inserted. Any other count is treated as failure and the
            ' exception is logged like any other.
            If Comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AnalisiLaboratorio")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Self-contained update with the same open, transact, commit-or-rollback and close sequence as
    ''' the self-contained insert.
    ''' </summary>
    Public Function ModificaAnalisiControlloAttrezzatura(ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The exception converts the inner False into the Catch path so the transaction is
            ' rolled back.
            If Not ModificaAnalisiControlloAttrezzatura(DBdata, DBdataTran, Codice, Descrizione, TipoAnalisi, TipoRilevazione, TipoConfronto, UM, NumeroDecimali, ValoriPredefiniti, Laboratorio, Strumento, LivelloAnalisi, Note) Then
                Throw New Exception("er_ModificaAnalisiControlloAttrezzatura")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' Skipped when the failure happened before BeginTransaction returned.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Updates every descriptive column of the record identified by company and code on the
    ''' caller's connection and transaction. The code itself is only used in the WHERE clause and is
    ''' never changed.
    ''' </summary>
    Public Function ModificaAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoAnalisi As String, ByVal TipoRilevazione As FunzioniControlloQualita.TipoRilevazione, ByVal TipoConfronto As FunzioniControlloQualita.TipoConfronto, ByVal UM As String, ByVal NumeroDecimali As Integer, ByVal ValoriPredefiniti As String, ByVal Laboratorio As String, ByVal Strumento As String, ByVal LivelloAnalisi As String, ByVal Note As String) As Boolean

        Try

            Dim Comando As String = "UPDATE an_attr_anco"
            ' The audit columns are refreshed on each update: the database's own timestamp, the
            ' current user, and the login's program name.
            Comando &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Comando &= " PWUTENTE='" & Login.Utente & "',"
            Comando &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Comando &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= " TIPOANALISI='" & Utility.ValidateString(TipoAnalisi, TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' An enum value outside these cases adds no assignment, so that column keeps its
            ' stored value while the rest of the row is updated.
            Select Case TipoRilevazione
                Case FunzioniControlloQualita.TipoRilevazione.Descrittiva : Comando &= " TIPORILEVAZIONE='D',"
                Case FunzioniControlloQualita.TipoRilevazione.Booleana : Comando &= " TIPORILEVAZIONE='B',"
                Case FunzioniControlloQualita.TipoRilevazione.Selezione : Comando &= " TIPORILEVAZIONE='S',"
                Case FunzioniControlloQualita.TipoRilevazione.Numerica : Comando &= " TIPORILEVAZIONE='N',"
                Case FunzioniControlloQualita.TipoRilevazione.Temporale : Comando &= " TIPORILEVAZIONE='T',"
            End Select
            Select Case TipoConfronto
                Case FunzioniControlloQualita.TipoConfronto.Uguale : Comando &= " TIPOCONFRONTO='=',"
                Case FunzioniControlloQualita.TipoConfronto.Maggiore : Comando &= " TIPOCONFRONTO='>',"
                Case FunzioniControlloQualita.TipoConfronto.Minore : Comando &= " TIPOCONFRONTO='<',"
                Case FunzioniControlloQualita.TipoConfronto.CompresoTra : Comando &= " TIPOCONFRONTO='C',"
            End Select
            Comando &= " UM='" & Utility.ValidateString(If(UM, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= " NUMERODECIMALI=" & NumeroDecimali & ","
            Comando &= " VALORIPREDEFINITI='" & Utility.ValidateString(If(ValoriPredefiniti, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= " LABORATORIO='" & Utility.ValidateString(If(Laboratorio, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= " STRUMENTO='" & Utility.ValidateString(If(Strumento, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            Comando &= " LIVELLOANALISI='" & Utility.ValidateString(If(LivelloAnalisi, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "',"
            ' This is the last SET item, so it carries no trailing comma before the WHERE.
            Comando &= " NOTE='" & Utility.ValidateString(If(Note, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'"
            Comando &= " WHERE DITTA='" & Login.Azienda & "'"
            Comando &= " AND CODICE='" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim Comm As New OdbcCommand(Comando, DBdata, DBdataTran)
            ' Requires exactly one affected row. A code that matches nothing counts as a failure,
            ' which makes the self-contained overload roll back.
            If Comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaAnalisiLaboratorio")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained delete. It opens a connection, begins a transaction, and commits only when
    ''' the inner delete succeeds. Otherwise it rolls back.
    ''' </summary>
    Public Function EliminaAnalisiControlloAttrezzatura(ByVal CodiceAnalisi As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The exception routes a False result into the Catch so the rollback runs before False
            ' is returned.
            If Not EliminaAnalisiControlloAttrezzatura(DBdata, DBdataTran, CodiceAnalisi) Then
                Throw New Exception("er_EliminaAnalisiControlloManuten")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            ' Rollback happens only if the transaction was actually started.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Deletes on the caller's connection and transaction. The conditions are passed to
    ''' Utility.DeleteRecord as separate strings rather than a finished WHERE clause.
    ''' </summary>
    Public Function EliminaAnalisiControlloAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceAnalisi As String) As Boolean

        Try

            Dim Condizione As New Collections.Specialized.StringCollection

            Condizione.Add("DITTA='" & Login.Azienda & "'")
            ' A Nothing code becomes an empty string, so it targets CODICE='' instead of failing
            ' on the escape.
            Condizione.Add("CODICE='" & Utility.ValidateString(If(CodiceAnalisi, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'")

            ' Success means exactly one deleted row. Zero rows, for an unknown code, fails just as
            ' more than one would.
            If Utility.DeleteRecord(DBdata, DBdataTran, "an_attr_anco", Condizione, True) <> 1 Then
                Throw New Exception("er_DeleteRecord")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Esiti controlli manutenzione"

    ''' <summary>
    ''' Copies five columns from the current row into a new result object. The caller must have
    ''' positioned the enumerator with MoveNext. A read or conversion failure is logged and gives
    ''' Nothing.
    ''' </summary>
    Private Function RiempiStrutturaEsitoContrManutenAttrezzatura(ByVal RigheDati As IEnumerator) As EsitoContrManutenAttrezzatura
        Try

            Dim EsitoContrManuten As New EsitoContrManutenAttrezzatura
            With EsitoContrManuten
                .Codice = RigheDati.Current("CODICE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .ImpostaStatoAttr = RigheDati.Current("IMPOSTASTATOATTR")
                .ImpostaBloccoUtil = RigheDati.Current("IMPOSTABLOCCOUTIL")
                .Note = RigheDati.Current("NOTE")
            End With
            Return EsitoContrManuten

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: it opens, delegates with no transaction and closes in the Finally, even
    ''' after a failure.
    ''' </summary>
    Public Function RecuperaEsitoContrManutenAttrezzatura(ByVal CodiceEsito As String) As EsitoContrManutenAttrezzatura
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaEsitoContrManutenAttrezzatura(DBdata, Nothing, CodiceEsito)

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
    ''' Works on a connection the caller keeps open, without a transaction.
    ''' </summary>
    Public Function RecuperaEsitoContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByVal CodiceEsito As String) As EsitoContrManutenAttrezzatura

        Try
            Return RecuperaEsitoContrManutenAttrezzatura(DBdata, Nothing, CodiceEsito)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core lookup on an_attr_esco, filtered by company and code, with Nothing treated as an empty
    ''' code.
    ''' </summary>
    Public Function RecuperaEsitoContrManutenAttrezzatura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceEsito As String) As EsitoContrManutenAttrezzatura

        Try
            Dim EsitoContrManuten As EsitoContrManutenAttrezzatura = Nothing
            Dim Comando As String = "SELECT * FROM an_attr_esco WHERE DITTA='" & Login.Azienda & "'"
            Comando &= " AND CODICE='" & Utility.ValidateString(If(CodiceEsito, ""), TelnoVan.TelnoVan.MatchType.Stringa) & "'"

            Dim comm As OdbcCommand = Nothing
            ' The command joins the transaction only when one is passed.
            If DBdataTran Is Nothing Then
                comm = New OdbcCommand(Comando, DBdata)
            Else
                comm = New OdbcCommand(Comando, DBdata, DBdataTran)
            End If
            Dim da As New OdbcDataAdapter(comm)
            Dim dt As New DataTable
            da.Fill(dt)

            ' No matching row leaves the result at Nothing. With several rows, the last one mapped
            ' is the one returned.
            Dim oEnum As IEnumerator = dt.Rows.GetEnumerator
            While oEnum.MoveNext = True
                EsitoContrManuten = RiempiStrutturaEsitoContrManutenAttrezzatura(oEnum)
            End While

            Return EsitoContrManuten
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, delegates with no transaction, and always closes the connection in
    ''' the Finally.
    ''' </summary>
    Public Function RecuperaListaEsitiContrManutenAttrezzatura() As List(Of EsitoContrManutenAttrezzatura)
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaListaEsitiContrManutenAttrezzatura(DBdata, Nothing)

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
    ''' Uses the caller's open connection and delegates with Nothing as the transaction argument, so
    ''' the read runs outside any transaction.
    ''' </summary>
    Public Function RecuperaListaEsitiContrManutenAttrezzatura(ByRef DBdata As OdbcConnection) As List(Of EsitoContrManutenAttrezzatura)

        Try

            Return RecuperaListaEsitiContrManutenAttrezzatura(DBdata, Nothing)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#End Region

End Class
