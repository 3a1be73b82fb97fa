' Reads and writes translated values over ODBC, stored in tables whose rows are keyed by CODICE
' and LINGUA and can be scoped by a DITTA column. Each operation is layered. An overload taking a
' connection string opens its own connection, and for writes its own transaction. It delegates to
' the overload taking an open connection, which passes a transaction, or Nothing, to the innermost
' overload that builds and runs the SQL. The Login given to the constructor is shared by all
' methods: Azienda scopes the DITTA filters, Utente and ApplicazioneDelTab stamp written rows, and
' Utente labels each logged error. Each method catches its own exceptions, logs them through
' Utility.LogRecord and returns Nothing or False rather than rethrowing.
Imports TelnoVan.TelnoVan

Public Class FunzioniLingue

    ''' <summary>
    ''' Assigned only in the constructor, and only when a non-Nothing value is passed.
    ''' </summary>
    Private Login As StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Login is kept only when a value is given, and Utility is then built from whatever Login
    ''' holds, so the assignment has to come first.
    ''' </summary>
    Public Sub New(ByVal LoginValue As StrutturaLogin)
        If Not LoginValue Is Nothing Then
            Login = LoginValue
        End If
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' One row of a language table, as produced by RecuperaLingua and RecuperaListaLingue and
    ''' consumed by InserisciValori and ModificaValore; the readers fill Ditta from Login.Azienda,
    ''' not from the row.
    ''' </summary>
    Public Structure StrutturaLingua
        Dim Ditta As String
        Dim Codice As String
        Dim Lingua As String
        Dim Valore As String
    End Structure

#Region "Funzioni di lettura"

    ''' <summary>
    ''' Single lookup on a connection it opens and closes itself; the result is '' when no row
    ''' matches and Nothing when opening or querying fails.
    ''' </summary>
    Public Function RecuperaSingoloValore(ByVal DBConnString As String, ByVal Tabella As String, _
                                          ByVal Codice As String, ByVal Lingua As String, _
                                          ByVal UsaDitta As Boolean, _
                                          Optional ByVal WhereConditions As Collections.Specialized.StringCollection = Nothing) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            ' Passing Nothing selects the transaction overload with no transaction, so the query
            ' runs outside any transaction.
            Dim Valore As String = RecuperaSingoloValore(DBdata, Nothing, Tabella, Codice, Lingua, UsaDitta, WhereConditions)

            DBdata.Close()

            Return Valore

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        Finally
            ' Closes only a connection that an exception left open; on the normal path it was
            ' already closed above.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lookup on a connection the caller has opened and will close, without a transaction.
    ''' </summary>
    Public Function RecuperaSingoloValore(ByRef DBdata As Odbc.OdbcConnection, _
                                          ByVal Tabella As String, _
                                          ByVal Codice As String, ByVal Lingua As String, _
                                          ByVal UsaDitta As Boolean, _
                                          Optional ByVal WhereConditions As Collections.Specialized.StringCollection = Nothing) As String
        Try
            Return RecuperaSingoloValore(DBdata, Nothing, Tabella, Codice, Lingua, UsaDitta, WhereConditions)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT by concatenation: the table name and each extra condition go in as given,
    ''' while Codice, Lingua and Login.Azienda pass through Utility.ValidateString and are quoted,
    ''' with Nothing turned into ''. ExecuteScalar then yields VALORE of the first row only.
    ''' </summary>
    Public Function RecuperaSingoloValore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                          ByVal Tabella As String, _
                                          ByVal Codice As String, ByVal Lingua As String, _
                                          ByVal UsaDitta As Boolean, _
                                          Optional ByVal WhereConditions As Collections.Specialized.StringCollection = Nothing) As String
        Try
            Dim Valore As String = ""

            Dim Sql As String = "SELECT VALORE FROM " & Tabella & " WHERE CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.SqlString) & "' AND LINGUA='" & Utility.ValidateString(If(Lingua, ""), MatchType.SqlString) & "'"
            ' With UsaDitta a row qualifies when it is generic (DITTA NULL or '') or belongs to
            ' Login.Azienda, so a generic row and a company row can both match the same CODICE and
            ' LINGUA.
            If UsaDitta Then Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "')"
            If Not WhereConditions Is Nothing Then
                ' Blank or Nothing conditions are skipped; the others are ANDed in as written, so
                ' each must be a complete predicate, and they land before the ORDER BY.
                For Each Condition As String In WhereConditions
                    If (Condition & "").Trim <> "" Then Sql = Sql & " AND " & Condition
                Next
            End If
            ' Company rows sort first. With rows ('', 'Red') and ('X', 'Rosso') and Login.Azienda
            ' 'X', the CASE gives 0 to 'Rosso' and 1 to 'Red', so ExecuteScalar returns 'Rosso';
            ' with no company row the generic one comes back.
            If UsaDitta Then Sql = Sql & " ORDER BY CASE WHEN DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' THEN 0 ELSE 1 END"
            Dim DBcmd As Odbc.OdbcCommand = Nothing
            ' When the caller has a transaction pending on the connection, ADO.NET requires the
            ' command to carry it, so it is attached here.
            If DBdataTran Is Nothing Then
                DBcmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBcmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim Risultato As Object = DBcmd.ExecuteScalar()
            ' No row gives Nothing and a NULL column gives DBNull; both leave Valore at '', so ''
            ' means not found while Nothing from this method means an error.
            If Not Risultato Is Nothing AndAlso Not Risultato Is DBNull.Value Then
                Valore = Risultato
            End If

            Return Valore

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection for one description lookup with the fallbacks of the overload
    ''' below.
    ''' </summary>
    Public Function CalcolaDescrizioneInLingua(ByVal DBConnString As String, ByVal TabellaBase As String, _
                                               ByVal Codice As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            Dim Descrizione As String = CalcolaDescrizioneInLingua(DBdata, TabellaBase, Codice, Lingua, UsaDitta)

            DBdata.Close()

            Return Descrizione

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resolves a description in up to three steps: the requested language in TabellaBase_desc,
    ''' then English there, then the base table itself. For example, TabellaBase 'articoli' with
    ''' Lingua 'it' tries 'it' in articoli_desc, then 'en' in articoli_desc, then articoli.
    ''' </summary>
    Public Function CalcolaDescrizioneInLingua(ByRef DBdata As Odbc.OdbcConnection, ByVal TabellaBase As String, _
                                               ByVal Codice As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As String
        Try
            Dim Descrizione As String = ""

            ' When the _desc table is missing, both language steps are skipped and only the base
            ' table is asked.
            If Utility.DoesTableExists(DBdata, TabellaBase & "_desc", True) Then
                ' The & "" turns the Nothing returned on a lookup error into '', so an error is
                ' treated like a missing value and the next fallback still runs.
                Descrizione = (RecuperaSingoloValore(DBdata, TabellaBase & "_desc", Codice, Lingua, UsaDitta, Nothing) & "").Trim
                If (Descrizione & "").Trim = "" Then
                    ' English is retried only for other languages; the comparison ignores case, so
                    ' 'EN' is not looked up twice.
                    If Lingua.ToLower <> "en" Then
                        Descrizione = (RecuperaSingoloValore(DBdata, TabellaBase & "_desc", Codice, "en", UsaDitta, Nothing) & "").Trim
                    End If
                End If
            End If
            If (Descrizione & "").Trim = "" Then
                ' Utility.GetCodeValue is given the base table with CODICE and DESCRIZIONE as
                ' column names and UsaDitta passed on; unlike the _desc values, its result is not
                ' trimmed.
                Descrizione = (Utility.GetCodeValue(DBdata, TabellaBase, Codice, "CODICE", "DESCRIZIONE", UsaDitta, Nothing, "", -1) & "").ToString()
            End If

            Return Descrizione

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection for a lookup in a language table named directly, with no base table
    ''' behind it.
    ''' </summary>
    Public Function CalcolaDescrizioneInLingua_NoTabBase(ByVal DBConnString As String, ByVal TabellaDesc As String, _
                                                         ByVal Codice As String, ByVal Lingua As String, _
                                                         ByVal UsaDitta As Boolean, _
                                                         Optional ByVal WhereConditions As Collections.Specialized.StringCollection = Nothing) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            Dim Descrizione As String = CalcolaDescrizioneInLingua_NoTabBase(DBdata, TabellaDesc, Codice, Lingua, UsaDitta, WhereConditions)

            DBdata.Close()

            Return Descrizione

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same language-then-English lookup as CalcolaDescrizioneInLingua, but with no base-table
    ''' step, and WhereConditions applies to both attempts.
    ''' </summary>
    Public Function CalcolaDescrizioneInLingua_NoTabBase(ByRef DBdata As Odbc.OdbcConnection, _
                                                         ByVal TabellaDesc As String, _
                                                         ByVal Codice As String, ByVal Lingua As String, ByVal UsaDitta As Boolean, _
                                                         Optional ByVal WhereConditions As Collections.Specialized.StringCollection = Nothing) As String
        Try
            ' A missing table is raised as an exception, so it ends as a logged error and a
            ' Nothing result instead of ''.
            If Not Utility.DoesTableExists(DBdata, TabellaDesc, True) Then Throw New Exception("er_Tabella non esiste_" & TabellaDesc)

            Dim Descrizione As String = (RecuperaSingoloValore(DBdata, TabellaDesc, Codice, Lingua, UsaDitta, WhereConditions) & "").Trim
            If (Descrizione & "").Trim = "" Then
                If Lingua.ToLower <> "en" Then
                    Descrizione = (RecuperaSingoloValore(DBdata, TabellaDesc, Codice, "en", UsaDitta, WhereConditions) & "").Trim
                End If
            End If
            Return Descrizione

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to read one language row into a StrutturaLingua.
    ''' </summary>
    Public Function RecuperaLingua(ByVal DBConnString As String, ByVal Tabella As String, _
                                   ByVal Codice As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As StrutturaLingua
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            Dim Valore As StrutturaLingua = RecuperaLingua(DBdata, Nothing, Tabella, Codice, Lingua, UsaDitta)

            DBdata.Close()

            Return Valore

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Takes the connection ByVal, unlike the other overloads, and forwards with no transaction.
    ''' </summary>
    Public Function RecuperaLingua(ByVal DBdata As Odbc.OdbcConnection, ByVal Tabella As String, _
                                   ByVal Codice As String, ByVal Lingua As String, ByVal UsaDitta As Boolean) As StrutturaLingua
        Try
            Return RecuperaLingua(DBdata, Nothing, Tabella, Codice, Lingua, UsaDitta)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reads the row for one CODICE and LINGUA. When nothing matches, the structure keeps its
    ''' default, so Codice is Nothing; ModificaValore relies on that to tell a missing row from an
    ''' existing one.
    ''' </summary>
    Public Function RecuperaLingua(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                   ByVal Tabella As String, ByVal Codice As String, _
                                   ByVal Lingua As String, ByVal UsaDitta As Boolean) As StrutturaLingua
        Try
            Dim Valore As New StrutturaLingua

            Dim Sql As String = "SELECT LINGUA,VALORE FROM " & Tabella & " WHERE CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.SqlString) & "' AND LINGUA='" & Utility.ValidateString(If(Lingua, ""), MatchType.SqlString) & "'"
            ' Unlike RecuperaSingoloValore, this accepts only DITTA equal to Login.Azienda or ''
            ' (not NULL) and sets no order.
            If UsaDitta Then Sql = Sql & " AND (DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' OR DITTA='')"
            Dim DBcmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBcmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Using DBRead As Odbc.OdbcDataReader = DBcmd.ExecuteReader()
            ' Every row overwrites the same structure, so when a company row and a generic row
            ' both match, the result holds whichever the reader returns last.
            While DBRead.Read()
                If UsaDitta Then
                    ' Ditta is reported as Login.Azienda even when the row read was a generic one.
                    Valore.Ditta = Login.Azienda
                Else
                    Valore.Ditta = ""
                End If
                ' Codice is copied from the argument only when a row is read, which is why an
                ' empty result carries no Codice.
                Valore.Codice = Codice
                Valore.Lingua = DBRead("LINGUA")
                Valore.Valore = DBRead("VALORE")
            End While
            DBRead.Close()
            End Using

            Return Valore

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            ' Returning Nothing from a function that returns a Structure gives its default value,
            ' so an error looks the same as 'not found' to ModificaValore.
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection to list every language row of one CODICE.
    ''' </summary>
    Public Function RecuperaListaLingue(ByVal DBConnString As String, ByVal Tabella As String, _
                                        ByVal Codice As String, ByVal UsaDitta As Boolean) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            Dim ArrayValori As ArrayList = RecuperaListaLingue(DBdata, Nothing, Tabella, Codice, UsaDitta)

            DBdata.Close()

            Return ArrayValori

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes the connection ByVal and forwards with no transaction.
    ''' </summary>
    Public Function RecuperaListaLingue(ByVal DBdata As Odbc.OdbcConnection, _
                                        ByVal Tabella As String, ByVal Codice As String, _
                                        ByVal UsaDitta As Boolean) As ArrayList
        Try
            Return RecuperaListaLingue(DBdata, Nothing, Tabella, Codice, UsaDitta)

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns one StrutturaLingua per row of the CODICE across all languages; an empty list means
    ''' no rows, Nothing means an error.
    ''' </summary>
    Public Function RecuperaListaLingue(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                        ByVal Tabella As String, ByVal Codice As String, _
                                        ByVal UsaDitta As Boolean) As ArrayList
        Try
            Dim ArrayValori As New ArrayList

            Dim Sql As String = "SELECT LINGUA,VALORE FROM " & Tabella & " WHERE CODICE='" & Utility.ValidateString(Codice, MatchType.SqlString) & "'"
            ' With UsaDitta both the company rows and the generic rows are returned, so a language
            ' can appear twice, once per scope, in database order.
            If UsaDitta Then Sql = Sql & " AND (DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' OR DITTA='')"
            Dim DBcmd As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcmd = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                DBcmd = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim DBRead As Odbc.OdbcDataReader = DBcmd.ExecuteReader()
            While DBRead.Read()
                ' Fields are filled as in RecuperaLingua: Ditta from Login or '', Codice from the
                ' argument, and Lingua and Valore from the row.
                Dim Valore As New StrutturaLingua
                If UsaDitta Then
                    Valore.Ditta = Login.Azienda
                Else
                    Valore.Ditta = ""
                End If
                Valore.Codice = Codice
                Valore.Lingua = DBRead("LINGUA")
                Valore.Valore = DBRead("VALORE")
                ArrayValori.Add(Valore)
            End While
            DBRead.Close()

            Return ArrayValori

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return Nothing

        End Try
    End Function

#End Region

#Region "Funzioni di scrittura"

    ''' <summary>
    ''' Wraps the list insert in a transaction of its own; the inner False becomes an exception so
    ''' the catch rolls everything back. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function InserisciValori(ByVal DBConnString As String, ByVal Tabella As String, _
                                    ByVal ArrayValori As ArrayList, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction()

            'UN SINGOLO ERRORE FA ANDARE IN ROLLBACK
            If Not InserisciValori(DBdata, DBtran, Tabella, ArrayValori, UsaDitta) Then
                Throw New Exception("er_InserisciValori_" & Tabella)
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            ' DBtran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts each element, which must be a StrutturaLingua, on the caller's connection and
    ''' transaction. It stops at the first failed insert and returns False, and it does not roll
    ''' back; rows already written are left to the caller's commit or rollback.
    ''' </summary>
    Public Function InserisciValori(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                    ByVal Tabella As String, ByVal ArrayValori As ArrayList, _
                                    ByVal UsaDitta As Boolean) As Boolean
        Try
            For Each Valore As StrutturaLingua In ArrayValori
                If Not InserisciValore(DBdata, DBdataTran, Tabella, UsaDitta, Valore.Codice, Valore.Lingua, Valore.Valore) Then
                    Throw New Exception("er_InserisciValore_" & Valore.Codice & "_" & Valore.Lingua)
                End If
            Next

            Return True
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Writes one row with its bookkeeping columns: INUSE 0, USERINUSE and PRGINUSE '', PWDATA from
    ''' the database clock, PWUTENTE and PWPROGRAMMA from Login, and DITTA set to Login.Azienda only
    ''' when UsaDitta, otherwise ''.
    ''' </summary>
    Private Function InserisciValore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                     ByVal Tabella As String, ByVal UsaDitta As Boolean, _
                                     ByVal Codice As String, ByVal Lingua As String, ByVal Valore As String) As Boolean
        Try
            Dim SQL As String = " INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,LINGUA,VALORE) VALUES "
            SQL = SQL & " (0,'','', CURRENT_TIMESTAMP,'" & Utility.ValidateString(If(Login.Utente, ""), MatchType.SqlString) & "','" & Utility.ValidateString(If(Login.ApplicazioneDelTab, ""), MatchType.SqlString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(UsaDitta, If(Login.Azienda, ""), ""), MatchType.SqlString) & "',"
            ' STATO starts as '', the value RipristinaValore restores and AnnullaValore replaces
            ' with 'A'.
            SQL = SQL & "'',"
            SQL = SQL & "'" & Utility.ValidateString(If(Codice, ""), MatchType.SqlString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(If(Lingua, ""), MatchType.SqlString) & "',"
            SQL = SQL & "'" & Utility.ValidateString(Valore, MatchType.SqlString) & "')"

            Dim DBcmd As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            ' Exactly one affected row counts as success; any other count fails this insert and,
            ' through the callers, the whole list.
            If DBcmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciValore_" & Tabella & "_" & Codice & "_" & Lingua)

            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Same transaction wrapper as InserisciValori, around the insert-or-update overload; one
    ''' failing element rolls back the whole list.
    ''' </summary>
    Public Function ModificaValore(ByVal DBConnString As String, ByVal Tabella As String, _
                                   ByVal ArrayValori As ArrayList, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction()

            'UN SINGOLO ERRORE FA ANDARE IN ROLLBACK
            If Not ModificaValore(DBdata, DBtran, Tabella, ArrayValori, UsaDitta) Then
                Throw New Exception("er_ModificaValore_" & Tabella)
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Insert or update for each element, with RecuperaLingua in the same scope deciding which. For
    ''' example, ('C1', 'de', 'Text') with no 'de' row gets a default structure with Codice Nothing,
    ''' so an INSERT follows; when the row exists, VALORE and the audit columns are updated instead.
    ''' </summary>
    Public Function ModificaValore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                   ByVal Tabella As String, ByVal ArrayValori As ArrayList, _
                                   ByVal UsaDitta As Boolean) As Boolean
        Try
            For Each Valore As StrutturaLingua In ArrayValori
                ' The check reads the Codice of the structure found, so an element whose own
                ' Codice is '' always takes the insert branch.
                If (RecuperaLingua(DBdata, DBdataTran, Tabella, Valore.Codice, Valore.Lingua, UsaDitta).Codice & "").Trim = "" Then
                    If Not InserisciValore(DBdata, DBdataTran, Tabella, UsaDitta, Valore.Codice, Valore.Lingua, Valore.Valore) Then
                        Throw New Exception("er_InserisciValore_" & Valore.Codice & "_" & Valore.Lingua)
                    End If
                Else
                    Dim SQL As String = " UPDATE " & Tabella
                    SQL = SQL & " SET PWDATA=CURRENT_TIMESTAMP,"
                    SQL = SQL & " PWUTENTE='" & Utility.ValidateString(If(Login.Utente, ""), MatchType.SqlString) & "',"
                    SQL = SQL & " PWPROGRAMMA='" & Utility.ValidateString(If(Login.ApplicazioneDelTab, ""), MatchType.SqlString) & "',"
                    SQL = SQL & " VALORE='" & Utility.ValidateString(If(Valore.Valore, ""), MatchType.SqlString) & "'"
                    SQL = SQL & " WHERE CODICE='" & Utility.ValidateString(If(Valore.Codice, ""), MatchType.SqlString) & "' AND LINGUA='" & Utility.ValidateString(If(Valore.Lingua, ""), MatchType.SqlString) & "'"
                    ' With UsaDitta the update reaches both the company row and the generic row of
                    ' that CODICE and LINGUA, so both receive the new VALORE.
                    If UsaDitta Then SQL = SQL & " AND (DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' OR DITTA='')"

                    Dim DBcmd As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
                    ' At least one affected row is required; zero fails the element, and with it
                    ' the whole list.
                    If DBcmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ModificaValore_" & Tabella & "_" & Valore.Codice & "_" & Valore.Lingua)
                End If
            Next

            Return True
        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes all rows of a CODICE inside a transaction of its own, rolling back on failure.
    ''' </summary>
    Public Function EliminaValore(ByVal DBConnString As String, ByVal Tabella As String, _
                                  ByVal Codice As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction()

            'UN SINGOLO ERRORE FA ANDARE IN ROLLBACK
            If Not EliminaValore(DBdata, DBtran, Tabella, Codice, UsaDitta) Then
                Throw New Exception("er_EliminaValore_" & Tabella & "_" & Codice)
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes every language row of the CODICE, since no LINGUA condition is added; with UsaDitta,
    ''' company and generic rows both go. Only a negative result from Utility.DeleteRecord is
    ''' failure, so matching no rows still returns True.
    ''' </summary>
    Public Function EliminaValore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                  ByVal Tabella As String, ByVal Codice As String, _
                                  ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim WhereConditions As New Collections.Specialized.StringCollection
            WhereConditions.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.SqlString) & "'")
            If UsaDitta Then WhereConditions.Add("(DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' OR DITTA='')")
            If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, WhereConditions, True) < 0 Then
                Throw New Exception("er_EliminaValore_" & Tabella & "_" & Codice)
            End If
            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Marks all rows of a CODICE inside a transaction of its own, rolling back on failure.
    ''' </summary>
    Public Function AnnullaValore(ByVal DBConnString As String, ByVal Tabella As String, _
                                  ByVal Codice As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction()

            'UN SINGOLO ERRORE FA ANDARE IN ROLLBACK
            If Not AnnullaValore(DBdata, DBtran, Tabella, Codice, UsaDitta) Then
                Throw New Exception("er_AnnullaValore_" & Tabella & "_" & Codice)
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Has Utility.SetFlag put 'A' in STATO for every language row of the CODICE, in the same scope
    ''' as EliminaValore, and RipristinaValore sets it back.
    ''' </summary>
    Public Function AnnullaValore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                  ByVal Tabella As String, ByVal Codice As String, _
                                  ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim WhereConditions As New Collections.Specialized.StringCollection
            WhereConditions.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.SqlString) & "'")
            If UsaDitta Then WhereConditions.Add("(DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' OR DITTA='')")
            ' Only a negative result is failure; matching no rows still returns True.
            If Utility.SetFlag(DBdata, DBdataTran, Tabella, "A", "STATO", WhereConditions) < 0 Then
                Throw New Exception("er_AnnullaValore_" & Tabella & "_" & Codice)
            End If
            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Restores all rows of a CODICE inside a transaction of its own, rolling back on failure.
    ''' </summary>
    Public Function RipristinaValore(ByVal DBConnString As String, ByVal Tabella As String, _
                                     ByVal Codice As String, ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBtran As Odbc.OdbcTransaction = Nothing
        Try
            'DEVO FARE UN OPEN PER VERIFICARE IL DBNAME
            DBdata.ConnectionString = DBConnString
            DBdata.Open()

            DBtran = DBdata.BeginTransaction()

            'UN SINGOLO ERRORE FA ANDARE IN ROLLBACK
            If Not RipristinaValore(DBdata, DBtran, Tabella, Codice, UsaDitta) Then
                Throw New Exception("er_RipristinaValore_" & Tabella & "_" & Codice)
            End If

            DBtran.Commit()
            DBdata.Close()

            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Return False

        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of AnnullaValore: sets STATO back to '', the value InserisciValore writes, for
    ''' every language row of the CODICE in the same scope, treating only a negative result as
    ''' failure.
    ''' </summary>
    Public Function RipristinaValore(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                     ByVal Tabella As String, ByVal Codice As String, _
                                     ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim WhereConditions As New Collections.Specialized.StringCollection
            WhereConditions.Add("CODICE='" & Utility.ValidateString(If(Codice, ""), MatchType.SqlString) & "'")
            If UsaDitta Then WhereConditions.Add("(DITTA='" & Utility.ValidateString(If(Login.Azienda, ""), MatchType.SqlString) & "' OR DITTA='')")
            If Utility.SetFlag(DBdata, DBdataTran, Tabella, "", "STATO", WhereConditions) < 0 Then
                Throw New Exception("er_RipristinaValore_" & Tabella & "_" & Codice)
            End If
            Return True

        Catch Exp As Exception
            Utility.LogRecord(Exp, Login.Utente)
            Return False

        End Try
    End Function

#End Region

End Class
