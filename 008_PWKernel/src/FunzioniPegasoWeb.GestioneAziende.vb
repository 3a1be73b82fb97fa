' Reads and checks the list of languages enabled for a company, and creates, edits, cancels,
' restores and finishes setting up company records in the an_aziende table over ODBC. Most
' operations come as overloads: one opens its own connection (and, for writes, a transaction) from
' Login.DBString, and one or two others work on a connection and optional transaction the caller
' gives, so several steps can share one commit or rollback. Errors are caught in every method,
' logged through Utility.LogRecord and turned into Nothing, False or a stResult value, so callers
' must check return values. The write methods rebuild the shared Utility field from the Login they
' receive before using it. CompletaCreazioniAzienda chains the update with application activation,
' local admin access creation, module activation and function settings.
Imports System
Imports System.IO
Imports System.Net.Mail
Imports System.Data
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Web.Security
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports Siberix.ReportWriter
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Text.RegularExpressions.Match
Imports OfficeOpenXml
Imports System.Threading
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web

Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Opens its own connection from the Login in scope and hands off to the transaction-aware
    ''' overload. Any failure, including a failed Open, is logged and gives Nothing; the Finally
    ''' closes the connection if the normal path did not.
    ''' </summary>
    Public Function RecuperaLingueAzienda(ByVal Codice As String) As ArrayList
        Dim DbConnection As New OdbcConnection

        Try

            DbConnection.ConnectionString = Login.DBString
            DbConnection.Open()

            RecuperaLingueAzienda = RecuperaLingueAzienda(DbConnection, Nothing, Codice)
            DbConnection.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaLingueAzienda = Nothing
        Finally
            If DbConnection.State <> ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on a caller-owned connection with no transaction, so the connection stays open and its
    ''' state is up to the caller.
    ''' </summary>
    Public Function RecuperaLingueAzienda(ByRef DBSys As OdbcConnection, ByVal Codice As String) As ArrayList

        Try


            RecuperaLingueAzienda = RecuperaLingueAzienda(DBSys, Nothing, Codice)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaLingueAzienda = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Does the actual lookup. The result is the company's comma-separated LINGUE value split into
    ''' trimmed, upper-case codes; for example "it, en ,de" gives IT, EN, DE. A missing company, an
    ''' empty LINGUE value or any database error is logged and gives Nothing, never an empty list.
    ''' </summary>
    Public Function RecuperaLingueAzienda(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Codice As String) As ArrayList
        Dim Query As String
        Dim CmdSql As OdbcCommand
        Dim Elenco As String
        Dim IndiceElenco As String
        Dim ArrElenco As ArrayList

        Try

            ' Only rows whose STATO is null or empty count, so a company whose STATO has been set
            ' to a non-empty value (as AnnullaAzienda requests) is treated as having no languages.
            Query = "SELECT LINGUE FROM an_aziende WHERE (STATO IS NULL OR STATO = '') AND CODICE = ?"
            CmdSql = Nothing

            ' The command must be enlisted in the caller's transaction when there is one,
            ' otherwise ODBC rejects a command on a connection with an open transaction.
            If DBSysTran Is Nothing Then
                CmdSql = New OdbcCommand(Query, DBSys)
            Else
                CmdSql = New OdbcCommand(Query, DBSys, DBSysTran)
            End If
            ' ODBC binds ? markers by position, not by the parameter name; the code is trimmed
            ' here but the error text below uses it untrimmed.
            CmdSql.Parameters.AddWithValue("@CODICE", (Codice & "").Trim())

            ' ExecuteScalar gives Nothing when no row matches; appending "" turns that, and a
            ' DBNull value, into an empty string.
            Elenco = (CmdSql.ExecuteScalar & "").Trim()

            If (Elenco & "").Trim() = "" Then
                Throw New Exception("er_RecuperaLingueAzienda_" & Codice)
            End If

            ArrElenco = New ArrayList

            ' Split keeps empty pieces, so "IT,,EN" yields an empty entry between IT and EN.
            For Each IndiceElenco In (Elenco & "").Trim().Split(",")
                ArrElenco.Add((IndiceElenco & "").Trim().ToUpper())
            Next


            RecuperaLingueAzienda = ArrElenco


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaLingueAzienda = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates. Because the inner overload catches its own errors,
    ''' this catch is reached mainly when the connection cannot be opened, and then gives KO rather
    ''' than ERRORE_GENERICO.
    ''' </summary>
    Public Function ControllaAbilitazioneLingua(ByVal Azienda As String, ByVal Lingua As String) As TelnoVan.TelnoVan.stResult
        Dim DbConnection As New OdbcConnection

        Try

            DbConnection.ConnectionString = Login.DBString
            DbConnection.Open()

            ControllaAbilitazioneLingua = ControllaAbilitazioneLingua(DbConnection, Nothing, Azienda, Lingua)
            DbConnection.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaAbilitazioneLingua = TelnoVan.TelnoVan.stResult.KO
        Finally
            If DbConnection.State <> ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller-owned connection, no transaction; exceptions here are reported as KO.
    ''' </summary>
    Public Function ControllaAbilitazioneLingua(ByRef DBSys As OdbcConnection, ByVal Azienda As String, ByVal Lingua As String) As TelnoVan.TelnoVan.stResult

        Try

            ControllaAbilitazioneLingua = ControllaAbilitazioneLingua(DBSys, Nothing, Azienda, Lingua)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaAbilitazioneLingua = TelnoVan.TelnoVan.stResult.KO
        Finally

        End Try
    End Function

    ''' <summary>
    ''' OK when the requested language is in the company's list, KO when it is not, ERRORE_GENERICO
    ''' when the list cannot be read. For example Lingua "en" against a LINGUE value of "it,en"
    ''' gives OK, because the requested value is upper-cased; it is not trimmed, so " en" gives KO.
    ''' </summary>
    Public Function ControllaAbilitazioneLingua(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Azienda As String, ByVal Lingua As String) As TelnoVan.TelnoVan.stResult
        Dim Elenco As ArrayList

        Try

            Elenco = RecuperaLingueAzienda(DBSys, DBSysTran, Azienda)

            ' Nothing means the lookup failed or the list was empty; throwing here routes that
            ' case to ERRORE_GENERICO instead of KO.
            If Elenco Is Nothing Then
                Throw New Exception("er_RecuperaLingueAzienda_" & Azienda)
            End If

            If Elenco.Contains((Lingua & "").ToUpper()) Then
                ControllaAbilitazioneLingua = TelnoVan.TelnoVan.stResult.OK
            Else
                ControllaAbilitazioneLingua = TelnoVan.TelnoVan.stResult.KO
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaAbilitazioneLingua = TelnoVan.TelnoVan.stResult.ERRORE_GENERICO
        Finally

        End Try
    End Function

#Region "STRUTTURE"

#End Region

#Region "AZIENDE_RUNTIME"
    ''' <summary>
    ''' Creates a company in its own transaction: the inner overload does the insert, and only a
    ''' True result leads to a commit. On False or any exception the transaction is rolled back, so
    ''' no partial row remains. The Login parameter supplies both the connection string and the user
    ''' for logging.
    ''' </summary>
    Public Function InserisciAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Azienda As StrutturaAzienda) As Boolean
        Dim DbConnection As New OdbcConnection
        Dim DbTransaction As OdbcTransaction = Nothing

        ' Utility is a shared member; it is rebuilt from this Login so logging and encryption use
        ' the caller's context.
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            DbConnection.ConnectionString = Login.DBString
            DbConnection.Open()
            DbTransaction = DbConnection.BeginTransaction()
            ' The inner overload returns False instead of throwing, so the False result is
            ' converted to an exception here to reach the rollback.
            If InserisciAzienda(Login, DbConnection, DbTransaction, Azienda) = False Then Throw New Exception("Impossibile creare azienda")

            DbTransaction.Commit()

            DbConnection.Close()

            InserisciAzienda = True

        Catch ex As Exception
            ' DbTransaction stays Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DbTransaction IsNot Nothing Then DbTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciAzienda = False
        Finally
            If DbConnection.State <> ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one an_aziende row inside the caller's connection and transaction, without
    ''' committing or rolling back; the caller decides that from the Boolean result. The four
    ''' connection strings are stored encrypted through Utility.CryptData, and several columns
    ''' receive fixed values: INUSE 0, PWPROGRAMMA 'GestionePegasoWeb', NUMMAXSCHEDE 10, ORDINE 0,
    ''' while PWUTENTE records the logged-in user.
    ''' </summary>
    Public Function InserisciAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As StrutturaAzienda) As Boolean
        Dim Query As String
        Dim CmdSql As OdbcCommand
        Dim Result As Integer
        Dim UltimoCodice As Integer = 1

        Utility = New TelnoVan.TelnoVan(Login)

        Try

            'calcolare codice azienda progressivo a 10 cifre.
            Query = ""
            ' With no code given, the next code is MAX(CODICE) + 1, padded to ten digits. For
            ' example a highest code of "0000000041" parses to 41, becomes 42 and is written as
            ' "0000000042"; an empty table leaves the initial 1, giving "0000000001". CODICE must
            ' hold numeric text for Integer.Parse to succeed.
            If (Azienda.Codice & "") = "" Then
                Query = "Select MAX(CODICE) FROM an_aziende"
                CmdSql = New OdbcCommand(Query, DBsys, DBsysTran)

                Dim ult As String = CmdSql.ExecuteScalar() & ""
                If ult <> "" Then UltimoCodice = Integer.Parse(ult) + 1
            End If


            ' Definisco la query per l'inserimento dell'azienda in db
            Query = "INSERT INTO an_aziende (STATO,INUSE,USERINUSE,PRGINUSE,CODICE,DESCRIZIONE,ALIAS,CODEMAP,CITTA,INDIRIZZO,PROVINCIA,NAZIONE,VALUTA,PARTITAIVA,CODICEFISCALE,CAP,TELEFONO,FAX,DBsys,DB2,DBARCHIVIO,DOCPATH,TEMPLATEPATH,"
            Query += "GLOBAL,IMAGESPATH,GRUPPO,PWUTENTE,PWPROGRAMMA,ICONA,IVA,LOGO,NUMMAXSCHEDE,ORDINE,PROVUFFREGIMP,REA,CAPITALESOCIALE,SOCIOUNICO,STATOLIQUIDAZIONE,REGIMEFISCALE,TIPOSOC,DATAAGG,VERSIONE,LINGUE,DATAUPDATE,COLOREAZIENDA)"
            Query += "VALUES(?,0,'','',"
            '-- CODICE
            If (Azienda.Codice & "") = "" Then
                ' The generated code goes in as a literal, so no CODICE parameter is added further
                ' down; the ? marker count and the parameter list must change together.
                Query += "'" & UltimoCodice.ToString.PadLeft(10, "0") & "',"
            Else
                Query += "?,"
            End If
            Query += "?,?,?,"

            Query += "?,?,?,?,?,?,?,?,"

            Query += "?,?,?,?,?,?,?,?,"

            ' After IMAGESPATH, GRUPPO and PWUTENTE come the literals for PWPROGRAMMA and ICONA,
            ' the IVA marker, then the literals for LOGO, NUMMAXSCHEDE and ORDINE.
            Query += "?,?,?,'GestionePegasoWeb','',?,''," & 10 & ",0,"
            Query += "?,?,"
            ' CapitaleSociale is written as a literal rounded to six decimals; the comma-to-dot
            ' swap makes a culture such as Italian valid SQL, for example 10000,5 becomes 10000.5.
            Query += Math.Round(Azienda.CapitaleSociale, 6).ToString.Replace(",", ".") & ","
            Query += Utility.Convert_BooleanToInt(Azienda.SocioUnico) & ","
            Query += Utility.Convert_BooleanToInt(Azienda.StatoLiquidazione) & ","
            Query += "?,?,?,?,?,?,?)"

            ' Parameters are added in exactly the order of the ? markers, since ODBC ignores the
            ' names; inserting or moving a column means moving its parameter too.
            CmdSql = New OdbcCommand(Query, DBsys, DBsysTran)
            CmdSql.Parameters.AddWithValue("@STATO", Azienda.Stato & "")
            ' Added only when the caller supplied a code, matching the ? written in that case.
            If (Azienda.Codice & "") <> "" Then CmdSql.Parameters.AddWithValue("@CODICE", Azienda.Codice & "")
            CmdSql.Parameters.AddWithValue("@DESCRIZIONE", Azienda.Descrizione & "")
            CmdSql.Parameters.AddWithValue("@ALIAS", Azienda.AliasAzienda & "")
            CmdSql.Parameters.AddWithValue("@CODEMAP", Azienda.CodeMap & "")
            CmdSql.Parameters.AddWithValue("@CITTA", Azienda.Citta & "")
            CmdSql.Parameters.AddWithValue("@INDIRIZZO", Azienda.Indirizzo & "")
            CmdSql.Parameters.AddWithValue("@PROVINCIA", Azienda.Provincia & "")
            CmdSql.Parameters.AddWithValue("@NAZIONE", Azienda.Nazione & "")
            CmdSql.Parameters.AddWithValue("@VALUTA", Azienda.Valuta & "")
            CmdSql.Parameters.AddWithValue("@PARTITAIVA", Azienda.PartitaIva & "")
            CmdSql.Parameters.AddWithValue("@CODICEFISCALE", Azienda.CodiceFiscale & "")
            CmdSql.Parameters.AddWithValue("@CAP", Azienda.Cap & "")
            CmdSql.Parameters.AddWithValue("@TELEFONO", Azienda.Telefono & "")
            CmdSql.Parameters.AddWithValue("@FAX", Azienda.Fax & "")
            ' This value feeds the column named DBsys in the column list; only position matters.
            CmdSql.Parameters.AddWithValue("@DB", Utility.CryptData(Azienda.DBString & ""))
            CmdSql.Parameters.AddWithValue("@DB2", Utility.CryptData(Azienda.DB2String & ""))
            CmdSql.Parameters.AddWithValue("@DBARCHIVIO", Utility.CryptData(Azienda.DBArchivioString & ""))
            CmdSql.Parameters.AddWithValue("@DOCPATH", Azienda.DocPath & "")
            CmdSql.Parameters.AddWithValue("@TEMPLATEPATH", Azienda.TemplatePath & "")
            CmdSql.Parameters.AddWithValue("@GLOBAL", Utility.CryptData(Azienda.DBGlobalString & ""))
            CmdSql.Parameters.AddWithValue("@IMAGESPATH", Azienda.ImagesPath & "")
            CmdSql.Parameters.AddWithValue("@GRUPPO", Azienda.Gruppo & "")
            CmdSql.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("@IVA", Azienda.Iva & "")
            CmdSql.Parameters.AddWithValue("@PROVUFFREGIMP", Azienda.ProvUffRegImp & "")
            CmdSql.Parameters.AddWithValue("@REA", Azienda.NumREA & "")
            CmdSql.Parameters.AddWithValue("@REGIMEFISCALE", Azienda.RegimeFiscale & "")
            CmdSql.Parameters.AddWithValue("@TIPOSOC", Azienda.TipoSoc)
            CmdSql.Parameters.AddWithValue("@DATAAGG", Azienda.DataAgg)
            CmdSql.Parameters.AddWithValue("@VERSIONE", Azienda.Versione & "")
            CmdSql.Parameters.AddWithValue("@LINGUE", Azienda.Lingue & "")
            CmdSql.Parameters.AddWithValue("@DATAUPDATE", Azienda.DataUpdate)
            CmdSql.Parameters.AddWithValue("@COLOREAZIENDA", Azienda.ColoreAzienda & "")

            Result = CmdSql.ExecuteNonQuery()

            ' A non-positive row count is treated as failure so the wrapper rolls back.
            If Result <= 0 Then Throw New Exception("impossibile inserire azienda")

            InserisciAzienda = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciAzienda = False
        End Try
    End Function

    ''' <summary>
    ''' Updates a company in its own transaction, committing only when the inner overload reports
    ''' success and rolling back otherwise, in the same pattern as InserisciAzienda.
    ''' </summary>
    Public Function ModificaAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Azienda As StrutturaAzienda) As Boolean
        Dim DbConnection As New OdbcConnection
        Dim DbTransaction As OdbcTransaction = Nothing

        Utility = New TelnoVan.TelnoVan(Login)

        Try
            DbConnection.ConnectionString = Login.DBString
            DbConnection.Open()
            DbTransaction = DbConnection.BeginTransaction()
            If ModificaAzienda(Login, DbConnection, DbTransaction, Azienda) = False Then Throw New Exception("Impossibile modificare azienda")

            DbTransaction.Commit()

            DbConnection.Close()

            ModificaAzienda = True

        Catch ex As Exception
            If DbTransaction IsNot Nothing Then DbTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaAzienda = False
        Finally
            If DbConnection.State <> ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose CODICE matches Azienda.Codice, inside the
    ''' caller's transaction. INUSE, PWUTENTE, PWPROGRAMMA, ICONA, LOGO, NUMMAXSCHEDE, ORDINE and
    ''' DATAUPDATE are not in the SET list and keep their stored values.
    ''' </summary>
    Public Function ModificaAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByRef DBsys As OdbcConnection, ByRef DBsysTran As OdbcTransaction, ByVal Azienda As StrutturaAzienda) As Boolean
        Dim Query As String
        Dim CmdSql As OdbcCommand
        Dim Result As Integer

        Utility = New TelnoVan.TelnoVan(Login)

        Try

            ' Definisco la query per la modifica dell'azienda in db
            Query = "UPDATE an_aziende"
            Query += " SET DESCRIZIONE=?,"
            Query += " CITTA=?,"
            Query += " INDIRIZZO=?,"
            Query += " PROVINCIA=?,"
            Query += " NAZIONE=?,"
            Query += " VALUTA=?,"
            Query += " PARTITAIVA=?,"
            Query += " CODICEFISCALE=?,"
            Query += " GRUPPO=?,"

            Query += " CAP=?,"
            Query += " TELEFONO=?,"
            Query += " ALIAS=?,"
            Query += " CODEMAP=?,"
            Query += " DB=?,"
            Query += " DB2=?,"
            Query += " GLOBAL=?,"
            Query += " DBARCHIVIO=?,"
            Query += " DOCPATH=?,"
            Query += " TEMPLATEPATH=?,"
            Query += " IMAGESPATH=?,"
            Query += " FAX=?,"
            Query += " IVA=?,"
            Query += " STATO=?,"
            Query += " PROVUFFREGIMP=?,"
            Query += " REA=?,"
            ' As in the insert, these three values are built into the text rather than passed as
            ' parameters, so they are absent from the parameter list below.
            Query += " CAPITALESOCIALE=" & Math.Round(Azienda.CapitaleSociale, 6).ToString.Replace(",", ".") & ","
            Query += " SOCIOUNICO=" & Utility.Convert_BooleanToInt(Azienda.SocioUnico) & ","
            Query += " STATOLIQUIDAZIONE=" & Utility.Convert_BooleanToInt(Azienda.StatoLiquidazione) & ","
            Query += " REGIMEFISCALE=?,"
            Query += " TIPOSOC=?,"
            Query += " DATAAGG=?,"
            Query += " VERSIONE=?,"
            Query += " LINGUE=?,"
            Query += " COLOREAZIENDA=?"

            Query += " WHERE CODICE=?"

            ' Parameters follow the SET list order exactly, ending with CODICE for the WHERE
            ' clause.
            CmdSql = New OdbcCommand(Query, DBsys, DBsysTran)
            CmdSql.Parameters.AddWithValue("@DESCRIZIONE", Azienda.Descrizione & "")
            CmdSql.Parameters.AddWithValue("@CITTA", Azienda.Citta & "")
            CmdSql.Parameters.AddWithValue("@INDIRIZZO", Azienda.Indirizzo & "")
            CmdSql.Parameters.AddWithValue("@PROVINCIA", Azienda.Provincia & "")
            CmdSql.Parameters.AddWithValue("@NAZIONE", Azienda.Nazione & "")
            CmdSql.Parameters.AddWithValue("@VALUTA", Azienda.Valuta & "")
            CmdSql.Parameters.AddWithValue("@PARTITAIVA", Azienda.PartitaIva & "")
            CmdSql.Parameters.AddWithValue("@CODICEFISCALE", Azienda.CodiceFiscale & "")
            CmdSql.Parameters.AddWithValue("@GRUPPO", Azienda.Gruppo & "")
            CmdSql.Parameters.AddWithValue("@CAP", Azienda.Cap & "")
            CmdSql.Parameters.AddWithValue("@TELEFONO", Azienda.Telefono & "")
            CmdSql.Parameters.AddWithValue("@ALIAS", Azienda.AliasAzienda & "")
            CmdSql.Parameters.AddWithValue("@CODEMAP", Azienda.CodeMap & "")
            CmdSql.Parameters.AddWithValue("@DB", Utility.CryptData(Azienda.DBString & ""))
            CmdSql.Parameters.AddWithValue("@DB2", Utility.CryptData(Azienda.DB2String & ""))
            CmdSql.Parameters.AddWithValue("@GLOBAL", Utility.CryptData(Azienda.DBGlobalString & ""))
            CmdSql.Parameters.AddWithValue("@DBARCHIVIO", Utility.CryptData(Azienda.DBArchivioString & ""))
            CmdSql.Parameters.AddWithValue("@DOCPATH", Azienda.DocPath & "")
            CmdSql.Parameters.AddWithValue("@TEMPLATEPATH", Azienda.TemplatePath & "")
            CmdSql.Parameters.AddWithValue("@IMAGESPATH", Azienda.ImagesPath & "")
            CmdSql.Parameters.AddWithValue("@FAX", Azienda.Fax & "")
            CmdSql.Parameters.AddWithValue("@IVA", Azienda.Iva & "")
            CmdSql.Parameters.AddWithValue("@STATO", Azienda.Stato & "")
            CmdSql.Parameters.AddWithValue("@PROVUFFREGIMP", Azienda.ProvUffRegImp & "")
            CmdSql.Parameters.AddWithValue("@REA", Azienda.NumREA & "")
            CmdSql.Parameters.AddWithValue("@REGIMEFISCALE", Azienda.RegimeFiscale & "")
            CmdSql.Parameters.AddWithValue("@TIPOSOC", Azienda.TipoSoc)
            CmdSql.Parameters.AddWithValue("@DATAAGG", Azienda.DataAgg)
            CmdSql.Parameters.AddWithValue("@VERSIONE", Azienda.Versione & "")
            CmdSql.Parameters.AddWithValue("@LINGUE", Azienda.Lingue & "")
            CmdSql.Parameters.AddWithValue("@COLOREAZIENDA", Azienda.ColoreAzienda & "")
            CmdSql.Parameters.AddWithValue("@CODICE", Azienda.Codice & "")

            Result = CmdSql.ExecuteNonQuery()
            ' Zero affected rows means no company has this code, which is reported as failure.
            If Result <= 0 Then Throw New Exception("er_modificaazienda")

            ModificaAzienda = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaAzienda = False
        End Try
    End Function

    ''' <summary>
    ''' Requests a STATO value of "A" for the company through Utility.SetFlag, which receives the
    ''' connection string rather than a connection, so it runs outside any transaction in this file.
    ''' Any result other than OK becomes False.
    ''' </summary>
    Public Function AnnullaAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceAzienda As String) As Boolean
        Dim Condizioni As Specialized.StringCollection
        Dim Result As TelnoVan.TelnoVan.stResult

        Utility = New TelnoVan.TelnoVan(Login)

        Try

            Condizioni = New System.Collections.Specialized.StringCollection
            ' The code is put into the condition text through Utility.ValidateString with the
            ' Testuale match type and wrapped in quotes, instead of being bound as a parameter.
            Condizioni.Add("CODICE='" & Utility.ValidateString(CodiceAzienda & "", TelnoVan.TelnoVan.MatchType.Testuale) & "'")

            Result = Utility.SetFlag(Login.DBString, "an_aziende", "A", "STATO", Condizioni)
            If Result <> TelnoVan.TelnoVan.stResult.OK Then Throw New Exception("er_annullaazienda")

            AnnullaAzienda = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AnnullaAzienda = False
        End Try
    End Function

    ''' <summary>
    ''' Reverses AnnullaAzienda by passing an empty value for STATO, which is the value
    ''' RecuperaLingueAzienda accepts.
    ''' </summary>
    Public Function RipristinaAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceAzienda As String) As Boolean

        Dim Condizioni As Specialized.StringCollection
        Dim Result As TelnoVan.TelnoVan.stResult

        Utility = New TelnoVan.TelnoVan(Login)

        Try

            Condizioni = New System.Collections.Specialized.StringCollection
            Condizioni.Add("CODICE='" & Utility.ValidateString(CodiceAzienda & "", TelnoVan.TelnoVan.MatchType.Testuale) & "'")

            Result = Utility.SetFlag(Login.DBString, "an_aziende", "", "STATO", Condizioni)
            If Result <> TelnoVan.TelnoVan.stResult.OK Then Throw New Exception("er_ripristinaazienda")

            RipristinaAzienda = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RipristinaAzienda = False
        End Try
    End Function

    ''' <summary>
    ''' Finishes setup of a newly created company, using Azienda.Codice and Azienda.Gruppo. Within
    ''' one transaction it activates the GestionePegasoWeb application, creates the access "admin_"
    ''' plus the group, activates the management modules for it and stores its function settings. A
    ''' failure at any of these steps rolls all of them back and returns False.
    ''' </summary>
    Public Function CompletaCreazioniAzienda(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Azienda As StrutturaAzienda) As Boolean
        Dim DbConnection As New OdbcConnection
        Dim DbTransaction As OdbcTransaction = Nothing
        Dim Query As String
        Dim CmdSql As OdbcCommand
        Dim Accesso As StrutturaAccesso

        Try

            DbConnection.ConnectionString = Login.DBString
            DbConnection.Open()
            DbTransaction = DbConnection.BeginTransaction()
            ' This call uses the self-contained overload, which opens its own connection and
            ' transaction and commits on its own, so its update does not depend on the commit or
            ' rollback below.
            If ModificaAzienda(Login, Azienda) = False Then Throw New Exception("Impossibile modificare azienda")

            'Attiva applicazione solo per azienda creata runtime
            Query = "INSERT INTO pw_app_att (STATO,INUSE,PRGINUSE,USERINUSE,AZIENDA,APPLICAZIONE,SERIALKEY) VALUES "
            ' The stored serial key is the encrypted text "17|GestionePegasoWeb|", the company
            ' code, "|" and the next calendar year followed by 0331; + binds tighter than &, so
            ' the year is incremented before the concatenation.
            Query += "('',0,'','',?,'GestionePegasoWeb','" & Utility.CryptData("17|GestionePegasoWeb|" & Azienda.Codice & "|" & Date.Now.Year + 1 & "0331") & "')"
            CmdSql = New OdbcCommand(Query, DbConnection, DbTransaction)
            CmdSql.Parameters.AddWithValue("@AZIENDA", Azienda.Codice & "")
            ' A non-positive row count throws so the whole setup rolls back.
            If CmdSql.ExecuteNonQuery() <= 0 Then Throw New Exception("Impossibile attivare applicazione")

            Accesso = Nothing
            ' The user and the group both take the name "admin_" followed by the company's Gruppo
            ' value.
            Accesso.Utente = "admin_" & Azienda.Gruppo
            Accesso.Azienda = Azienda.Codice
            Accesso.Gruppo = "admin_" & Azienda.Gruppo
            Accesso.ProgrammaAvvio = "DESKTOP"
            Accesso.TimeOut = 0
            Accesso.Pagina = 1
            Accesso.Predefinito = False

            If InserisciAccesso(Login, DbConnection, DbTransaction, Accesso) = False Then Throw New Exception("impossibile creare amministratore locale")
            'attivazione moduli
            If AttivaModuliApplicazioneSuAccesso(DbConnection, DbTransaction, Azienda.Codice, "admin_" & Azienda.Gruppo, "admin_" & Azienda.Gruppo, "GestionePegasoWeb",
                                                 ",GESTISCI_UTENTI,GESTISCI_GRUPPI,GESTISCI_ACCESSI,GESTISCI_PARAMETRI,GESTISCI_TABELLE,GESTISCI_CONTATORI,GESTISCI_APPLICAZIONI,GESTISCI_BACKUP,GESTISCI_LOCK") = False Then
                ' The module list passed above begins with a comma and includes GESTISCI_LOCK,
                ' which the function settings below do not set.
                Throw New Exception("impossibile attivare i moduli")
            End If

            ' Hashtable.Add throws on a repeated key, which would be caught and roll the setup
            ' back.
            Dim FunzioniApp As New Hashtable
            FunzioniApp.Add("GESTISCI_UTENTI", "true")
            FunzioniApp.Add("GESTISCI_GRUPPI", "true")
            FunzioniApp.Add("GESTISCI_ACCESSI", "true")
            FunzioniApp.Add("GESTISCI_PARAMETRI", "true")
            FunzioniApp.Add("GESTISCI_TABELLE", "true")
            FunzioniApp.Add("GESTISCI_CONTATORI", "true")
            FunzioniApp.Add("GESTISCI_APPLICAZIONI", "true")
            FunzioniApp.Add("GESTISCI_BACKUP", "true")
            FunzioniApp.Add("MESSAGGIOCONFERMA", "true")
            FunzioniApp.Add("RIGHEPERPAGINA", "30")

            ' Writes the settings under the GESTIONE section for the same admin access and
            ' application; its return value is not checked.
            ImpostaFunzioniApplicazione(DbConnection, DbTransaction, Azienda.Codice, "admin_" & Azienda.Gruppo, "admin_" & Azienda.Gruppo, "GestionePegasoWeb", "GESTIONE", FunzioniApp)

            ' Commits the activation, access, modules and settings together; the connection is
            ' closed in the Finally.
            DbTransaction.Commit()

            CompletaCreazioniAzienda = True

        Catch ex As Exception
            ' The rollback covers only work done on this connection and transaction.
            If DbTransaction IsNot Nothing Then DbTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            CompletaCreazioniAzienda = False
        Finally
            If DbConnection.State <> ConnectionState.Closed Then DbConnection.Close()
        End Try
    End Function

#End Region

End Class
