' Reads the function registry (an_app_funz) and the parameter registry (an_app_param) of an
' application, and checks whether a module is enabled for the logged-in user in pw_accessi_mod.
' Many public methods come in pairs: one opens its own ODBC connection from Login.DBString,
' delegates and closes it, while the other works on a connection (and sometimes a transaction)
' owned by the caller, so several calls can share one. Query rows are turned into
' StrutturaFunzione or StrutturaParametro objects by the private Riempi helpers, which read the
' row the enumerator currently points at. Each method catches its exceptions, logs them with
' LogRecord and returns Nothing or False instead of throwing.
Imports System.IO
Imports System.Collections.Specialized

Imports System.Web

Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Data.Odbc

Imports System.Xml.XPath
Imports System.Globalization.CultureInfo

Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class TelnoVan

#Region "Applicazioni - Funzioni"

    ''' <summary>
    ''' Tries three condition sets from most to least specific and returns True at the first one
    ''' whose result is "true". For user U1 in group G1, a row for exactly U1/G1 is tried first,
    ''' then a group-wide row for G1 with a blank user, then a company-wide row with both blank.
    ''' Company and program are always part of the conditions.
    ''' </summary>
    Public Function ControlloAutorizzazioneModulo(ByRef DB As OdbcConnection, ByVal Applicazione As String, ByVal Modulo As String) As Boolean
        Try
            'Controllo prima con utente e gruppo
            Dim ListaCodici As New StringCollection
            ' Appending "" turns a Nothing login field into an empty string before it is escaped
            ' by ValidateString and quoted into the condition text.
            ListaCodici.Add("GRUPPO='" + ValidateString(Login.Gruppo & "", MatchType.SQL) + "'")
            ListaCodici.Add("UTENTE='" + ValidateString(Login.Utente & "", MatchType.SQL) + "'")
            ListaCodici.Add("AZIENDA='" + ValidateString(Login.Azienda & "", MatchType.SQL) + "'")
            ListaCodici.Add("PROGRAMMA='" + ValidateString(Applicazione & "", MatchType.SQL) + "'")
            ' Only the exact lowercase text "true" grants access; any other result, an empty one
            ' included, falls through to the next, broader check.
            If (GetCodeValue(DB, "pw_accessi_mod", Modulo, "MODULO", "ABILITATO", False, ListaCodici, "", -1) & "") = "true" Then
                Return True
            End If

            'Controllo senza utente
            ListaCodici.Clear()
            ListaCodici.Add("GRUPPO='" + ValidateString(Login.Gruppo & "", MatchType.SQL) + "'")
            ' The empty-string literal matches rows stored with a blank user, which act as the
            ' default for the whole group.
            ListaCodici.Add("UTENTE=''")
            ListaCodici.Add("AZIENDA='" + ValidateString(Login.Azienda & "", MatchType.SQL) + "'")
            ListaCodici.Add("PROGRAMMA='" + ValidateString(Applicazione & "", MatchType.SQL) + "'")
            If (GetCodeValue(DB, "pw_accessi_mod", Modulo, "MODULO", "ABILITATO", False, ListaCodici, "", -1) & "") = "true" Then
                Return True
            End If

            'Controllo senza utente e senza gruppo
            ListaCodici.Clear()
            ' Both user and group blank: the last fallback, the company-wide setting for this
            ' program and module.
            ListaCodici.Add("GRUPPO=''")
            ListaCodici.Add("UTENTE=''")
            ListaCodici.Add("AZIENDA='" + ValidateString(Login.Azienda & "", MatchType.SQL) + "'")
            ListaCodici.Add("PROGRAMMA='" + ValidateString(Applicazione & "", MatchType.SQL) + "'")
            Return (GetCodeValue(DB, "pw_accessi_mod", Modulo, "MODULO", "ABILITATO", False, ListaCodici, "", -1) & "") = "true"

        Catch ex As Exception
            ' Any failure during the lookups denies access rather than propagating.
            LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the row currently under the enumerator, so the caller must already have called MoveNext
    ''' and had it return True. Columns are read by name from the late-bound row, and appending ""
    ''' turns null values into empty strings. On failure it returns Nothing, which the list callers
    ''' then add to their result as is.
    ''' </summary>
    Private Function RiempiStrutturaFunzione(ByVal RigheDati As IEnumerator) As StrutturaFunzione
        Try
            Dim Funzione As New StrutturaFunzione

            Funzione.Programma = RigheDati.Current("PROGRAMMA") & ""
            Funzione.GruppoFunzioni = RigheDati.Current("GRUPPOFUNZIONI") & ""
            Funzione.Codice = RigheDati.Current("FUNZIONE") & ""
            ' TIPO holds the short text code written by InsertFunctionRegistry, converted back to
            ' a TipologiaCampo here.
            Funzione.Tipologia = RecuperaTipologiaCampoDaCodice(RigheDati.Current("TIPO") & "")
            Funzione.Valori = RigheDati.Current("VALORI") & ""
            Funzione.Database = RigheDati.Current("DB") & ""
            Funzione.Condizione = RigheDati.Current("CONDIZIONE") & ""
            Funzione.RicercaCodice = RigheDati.Current("RICERCACODICE") & ""
            Funzione.RicercaDescrizione = RigheDati.Current("RICERCADESCRIZIONE") & ""
            ' LIVELLO is read as text here, while InsertFunctionRegistry writes it as an integer.
            Funzione.Livello = RigheDati.Current("LIVELLO") & ""
            Funzione.Commento = RigheDati.Current("COMMENTO") & ""
            Funzione.DipendenzaDaParametro = RigheDati.Current("DIPENDENZAPARAMETRO") & ""
            Funzione.DipendenzaDaModulo = RigheDati.Current("DIPENDENZAMODULO") & ""

            Return Funzione
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and owns its own connection for one call; use the overload that takes a connection to
    ''' run several reads on the same one.
    ''' </summary>
    Public Function RecuperaListaFunzioni(ByVal Programma As String, Optional ByVal GruppoFunzioni As String = Nothing, Optional ByVal Livello As Integer = 0) As ArrayList
        Dim DB As New OdbcConnection
        Try
            'Apro la connessione
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Out As ArrayList = RecuperaListaFunzioni(DB, Programma, GruppoFunzioni, Livello)
            DB.Close()
            Return Out
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A nonzero State means the connection is still open, which happens when an exception
            ' skipped the Close in the Try block.
            If DB.State <> 0 Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the functions of a program ordered by group and code, or Nothing on error; an empty
    ''' result gives an empty list.
    ''' </summary>
    Public Function RecuperaListaFunzioni(ByRef DB As OdbcConnection, ByVal Programma As String, ByVal GruppoFunzioni As String, ByVal Livello As Integer) As ArrayList
        Try
            Dim Out As New ArrayList
            ' The level filter is "greater than or equal": Livello 0 returns levels 0, 1, 2 and
            ' up, while Livello 2 returns only levels 2 and above.
            Dim SQLString As String = "SELECT * FROM an_app_funz WHERE PROGRAMMA=? AND LIVELLO>=" & Livello

            ' Only Nothing skips the group filter; an empty string still filters, matching only
            ' rows whose GRUPPOFUNZIONI is blank.
            If Not GruppoFunzioni Is Nothing Then SQLString += " AND GRUPPOFUNZIONI=?"

            SQLString += " ORDER BY GRUPPOFUNZIONI,FUNZIONE;"

            Dim Cmd As New OdbcDataAdapter(SQLString, DB)
            ' ODBC placeholders are positional, so the values must be added in the order of the ?
            ' marks: program first, then the optional group.
            Cmd.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
            If Not GruppoFunzioni Is Nothing Then Cmd.SelectCommand.Parameters.AddWithValue("@GRUPPOFUNZIONI", GruppoFunzioni)
            Dim Tabella As New DataTable
            Cmd.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            ' Each row in the table becomes one entry, in the order given by ORDER BY.
            While RigheDati.MoveNext()
                Out.Add(RiempiStrutturaFunzione(RigheDati))
            End While

            Return Out

        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaInformazioniFunzione(ByVal Programma As String, ByVal CodiceFunzione As String) As StrutturaFunzione
        Dim DB As New OdbcConnection
        Try
            'Apro la connessione
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Funzione As StrutturaFunzione = RecuperaInformazioniFunzione(DB, Programma, CodiceFunzione)
            DB.Close()
            Return Funzione
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> 0 Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a blank StrutturaFunzione, not Nothing, when no row matches; Nothing only comes back
    ''' on error.
    ''' </summary>
    Public Function RecuperaInformazioniFunzione(ByRef DB As OdbcConnection, ByVal Programma As String, ByVal CodiceFunzione As String) As StrutturaFunzione
        Try
            Dim SQLString As String = "SELECT * FROM an_app_funz WHERE PROGRAMMA=? AND FUNZIONE=?;"
            Dim Cmd As New OdbcDataAdapter(SQLString, DB)
            Cmd.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
            Cmd.SelectCommand.Parameters.AddWithValue("@FUNZIONE", CodiceFunzione & "")
            Dim Tabella As New DataTable

            Cmd.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            ' If several rows matched, each assignment overwrites the previous one, so the last
            ' row read is the one returned.
            Dim StrutturaFunzione As New StrutturaFunzione
            While RigheDati.MoveNext()
                StrutturaFunzione = RiempiStrutturaFunzione(RigheDati)
            End While

            Return StrutturaFunzione

        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAnagraficaFunzioni(ByVal Programma As String) As ArrayList
        Dim DB As New OdbcConnection
        Try
            'Apro la connessione
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Out As ArrayList = RecuperaAnagraficaFunzioni(DB, Programma)
            DB.Close()
            Return Out
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> 0 Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns every function of the program, in no set order because the query has no ORDER BY,
    ''' with no level or group filter.
    ''' </summary>
    Public Function RecuperaAnagraficaFunzioni(ByRef DB As OdbcConnection, ByVal Programma As String) As ArrayList
        Try
            Dim SQLString As String = "SELECT * FROM an_app_funz WHERE PROGRAMMA=?;"
            Dim Cmd As New OdbcDataAdapter(SQLString, DB)
            Cmd.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
            Dim Tabella As New DataTable
            Cmd.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()
            Dim Out As New ArrayList
            While RigheDati.MoveNext()
                Out.Add(RiempiStrutturaFunzione(RigheDati))
            End While

            Return Out
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns both the connection and the transaction: the delete is committed only when the inner
    ''' overload reports success.
    ''' </summary>
    Public Function ClearAppFuncRegistry() As Boolean
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction
            ' The inner overload reports failure by returning False, so it is turned into an
            ' exception here to reach the rollback path.
            If Not ClearAppFuncRegistry(DBSys, DBSysTran) Then Throw New Exception("er_ClearAppFuncRegistry")
            DBSysTran.Commit()
            DBSys.Close()
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            ' The transaction is Nothing when Open or BeginTransaction failed, in which case there
            ' is nothing to roll back.
            If Not DBSysTran Is Nothing Then DBSysTran.Rollback()
            Return False
        Finally
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row of an_app_funz for all programs inside the caller's transaction;
    ''' committing or rolling back is left to the caller.
    ''' </summary>
    Public Function ClearAppFuncRegistry(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction) As Boolean
        Try
            Dim SQLString As String = "DELETE FROM an_app_funz"
            Dim Cmd As New OdbcCommand(SQLString, DBSys, DBSysTran)
            ' ExecuteNonQuery returns the number of deleted rows, so an already empty table gives
            ' 0 and still counts as success.
            If Cmd.ExecuteNonQuery() < 0 Then Throw New Exception("er_" + SQLString)
            Return True
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one function row inside the caller's transaction and returns False on any failure,
    ''' leaving the rollback to the caller.
    ''' </summary>
    Public Function InsertFunctionRegistry(ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, ByVal Programma As String, ByVal GruppoFunzioni As String, ByVal Funzione As String, ByVal Tipo As TipologiaCampo, ByVal Valori As String, ByVal DataBase As String, ByVal Condizione As String, ByVal RicercaCodice As String, ByVal RicercaDescrizione As String, ByVal Commento As String, ByVal Livello As LivelloParamFunz, ByVal DipParametro As String, ByVal DipModulo As String) As Boolean
        Try
            Dim SQLString As String = "INSERT INTO an_app_funz " + _
                "(INUSE,USERINUSE,PRGINUSE,STATO,PROGRAMMA,GRUPPOFUNZIONI,FUNZIONE,TIPO,VALORI,DB,CONDIZIONE,RICERCACODICE,RICERCADESCRIZIONE,COMMENTO,LIVELLO,DIPENDENZAPARAMETRO,DIPENDENZAMODULO)" + _
                " VALUES"
            ' The first four columns (INUSE, USERINUSE, PRGINUSE, STATO) are always written as 0
            ' and three empty strings.
            SQLString += " (0,'','', '', "
            ' Each text value has Nothing turned into "", is trimmed, then escaped by
            ' ValidateString before being quoted into the statement.
            SQLString += "'" + ValidateString((Programma & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((GruppoFunzioni & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((Funzione & "").Trim, MatchType.SQL) + "',"
            ' Each TipologiaCampo is stored as a short code, for example Data as 'dt' and
            ' RicercaMultipla as 'rm'; these are the TIPO values that RiempiStrutturaFunzione
            ' later converts back.
            Select Case Tipo
                Case TipologiaCampo.Stringa
                    SQLString += "'s',"
                Case TipologiaCampo.Boolean
                    SQLString += "'b',"
                Case TipologiaCampo.Integer
                    SQLString += "'i',"
                Case TipologiaCampo.Decimal
                    SQLString += "'d',"
                Case TipologiaCampo.Data
                    SQLString += "'dt',"
                Case TipologiaCampo.SceltaMultipla
                    SQLString += "'c',"
                Case TipologiaCampo.RicercaSingola
                    SQLString += "'rs',"
                Case TipologiaCampo.RicercaMultipla
                    SQLString += "'rm',"
                Case TipologiaCampo.RicercaMixed
                    SQLString += "'rx',"
                Case TipologiaCampo.StrMultiLine
                    SQLString += "'sm',"
            End Select
            SQLString += "'" + ValidateString((Valori & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((DataBase & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((Condizione & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((RicercaCodice & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((RicercaDescrizione & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((Commento & "").Trim, MatchType.SQL) + "',"
            ' The level is written unquoted as the enum's integer value, keeping LIVELLO numeric
            ' for the comparison in RecuperaListaFunzioni.
            SQLString += CInt(Livello) & ","
            SQLString += "'" + ValidateString((DipParametro & "").Trim, MatchType.SQL) + "',"
            SQLString += "'" + ValidateString((DipModulo & "").Trim, MatchType.SQL) + "')"
            Dim Cmd As New OdbcCommand(SQLString, DBSys, DBSysTran)
            ' An insert must affect exactly one row; any other count is treated as a failure.
            If Cmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InsertFunctionRegistry")
            Return True
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Applicazioni - Parametri"

    ''' <summary>
    ''' Same mapping as RiempiStrutturaFunzione, but the group and code come from GRUPPOPARAMETRI
    ''' and PARAMETRO. The caller must already have moved the enumerator onto a row.
    ''' </summary>
    Private Function RiempiStrutturaParametro(ByVal RigheDati As IEnumerator) As StrutturaParametro
        Try
            Dim Parametro As New StrutturaParametro

            Parametro.Programma = RigheDati.Current("PROGRAMMA") & ""
            Parametro.GruppoParametri = RigheDati.Current("GRUPPOPARAMETRI") & ""
            Parametro.Codice = RigheDati.Current("PARAMETRO") & ""
            Parametro.Tipologia = RecuperaTipologiaCampoDaCodice(RigheDati.Current("TIPO") & "")
            Parametro.Valori = RigheDati.Current("VALORI") & ""
            Parametro.Database = RigheDati.Current("DB") & ""
            Parametro.Condizione = RigheDati.Current("CONDIZIONE") & ""
            Parametro.RicercaCodice = RigheDati.Current("RICERCACODICE") & ""
            Parametro.RicercaDescrizione = RigheDati.Current("RICERCADESCRIZIONE") & ""
            Parametro.Livello = RigheDati.Current("LIVELLO") & ""
            Parametro.Commento = RigheDati.Current("COMMENTO") & ""
            Parametro.DipendenzaDaParametro = RigheDati.Current("DIPENDENZAPARAMETRO") & ""
            Parametro.DipendenzaDaModulo = RigheDati.Current("DIPENDENZAMODULO") & ""

            Return Parametro
        Catch ex As Exception
            LogRecord(ex, "PWNET")
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaParametri(ByVal Programma As String, ByVal GruppoParametri As String, ByVal Livello As Integer) As ArrayList
        Dim DB As New OdbcConnection
        Try
            'Apro la connessione
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Out As ArrayList = RecuperaListaParametri(DB, Programma, GruppoParametri, Livello)
            DB.Close()
            Return Out
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> 0 Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the parameters of one program at one level, ordered by group and code, or Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaListaParametri(ByRef DB As OdbcConnection, ByVal Programma As String, ByVal GruppoParametri As String, ByVal Livello As Integer) As ArrayList
        Try
            Dim Out As New ArrayList
            ' Unlike the function list, the level must match exactly: Livello 2 returns only level
            ' 2 parameters.
            Dim SQLString As String = "SELECT * FROM an_app_param WHERE PROGRAMMA=? AND LIVELLO=" & Livello

            ' Here Nothing, an empty string and whitespace all skip the group filter, whereas the
            ' function list skips it only for Nothing.
            Dim FiltroGruppo As Boolean = Not GruppoParametri Is Nothing AndAlso (GruppoParametri & "").Trim <> ""
            If FiltroGruppo Then SQLString += " AND GRUPPOPARAMETRI=?"

            SQLString += " ORDER BY GRUPPOPARAMETRI,PARAMETRO;"

            Dim Cmd As New OdbcDataAdapter(SQLString, DB)
            Cmd.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
            If FiltroGruppo Then Cmd.SelectCommand.Parameters.AddWithValue("@GRUPPOPARAMETRI", GruppoParametri)
            Dim Tabella As New DataTable
            Cmd.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                Out.Add(RiempiStrutturaParametro(RigheDati))
            End While

            Return Out

        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaInformazioniParametro(ByVal Programma As String, ByVal CodiceParametro As String) As StrutturaParametro
        Dim DB As New OdbcConnection
        Try
            'Apro la connessione
            DB.ConnectionString = Login.DBString
            DB.Open()
            ' Passing Nothing as the transaction makes the four-argument overload build its
            ' command without one.
            Dim Parametro As StrutturaParametro = RecuperaInformazioniParametro(DB, Nothing, Programma, CodiceParametro)
            DB.Close()
            Return Parametro
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> 0 Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience form with no transaction; it forwards to the overload that accepts one.
    ''' </summary>
    Public Function RecuperaInformazioniParametro(ByRef DB As OdbcConnection, ByVal Programma As String, ByVal CodiceParametro As String) As StrutturaParametro
        Try
            Return RecuperaInformazioniParametro(DB, Nothing, Programma, CodiceParametro)
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a blank StrutturaParametro when no row matches and Nothing only on error; with
    ''' several matches the last row read wins.
    ''' </summary>
    Public Function RecuperaInformazioniParametro(ByRef DB As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal Programma As String, ByVal CodiceParametro As String) As StrutturaParametro
        Try
            Dim SQLString As String = "SELECT * FROM an_app_param WHERE PROGRAMMA=? AND PARAMETRO=?;"
            Dim Cmd As OdbcCommand = Nothing
            ' A command on a connection that has an open transaction must be bound to it, so the
            ' transaction is attached only when one is given.
            If DBTran Is Nothing Then
                Cmd = New OdbcCommand(SQLString, DB)
            Else
                Cmd = New OdbcCommand(SQLString, DB, DBTran)
            End If
            Cmd.Parameters.AddWithValue("@PROGRAMMA", Programma & "")
            Cmd.Parameters.AddWithValue("@PARAMETRO", CodiceParametro & "")

            ' The adapter is built from the prepared command so that the transaction and
            ' parameters set above also apply to the fill.
            Dim CmdAdapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable

            CmdAdapter.Fill(Tabella)
            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            Dim StrutturaParametro As New StrutturaParametro
            While RigheDati.MoveNext()
                StrutturaParametro = RiempiStrutturaParametro(RigheDati)
            End While

            Return StrutturaParametro
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBString, delegates to the overload that takes a
    ''' connection, and closes it in Finally if an error left it open.
    ''' </summary>
    Public Function RecuperaAnagraficaParametri(ByVal Programma As String) As ArrayList
        Dim DB As New OdbcConnection
        Try
            'Apro la connessione
            DB.ConnectionString = Login.DBString
            DB.Open()
            Dim Out As ArrayList = RecuperaAnagraficaParametri(DB, Programma)
            DB.Close()
            Return Out
        Catch ex As Exception
            LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> 0 Then DB.Close()
        End Try
    End Function

#End Region

End Class
