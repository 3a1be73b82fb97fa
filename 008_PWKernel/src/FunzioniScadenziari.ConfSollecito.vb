' Reads and maintains the configuration rows of dt_scad_solp_conf, each keyed by CHIAVE and
' carrying a LIVELLO level and a TIPOPAG code. Most operations come as three overloads: one opens
' its own connection from Login.DBAziendaString, one takes an open connection, and one also takes
' a transaction that is attached to every command so the work joins the caller's unit of work.
' Reads keep only rows whose DITTA is empty or equals Login.Azienda and whose STATO is empty.
' AnnullaConfSollecito sets STATO to "A", so an annulled row drops out of those reads. Failures
' are logged through Utility.LogRecord and turned into a sentinel return value instead of being
' thrown.
Imports System.Data.Odbc
Imports System.IO
Imports System.Text.RegularExpressions
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniScadenziari

#Region " Collection confgurazioni solleciti "

    ''' <summary>
    ''' Builds one ConfSollecito from the row the enumerator is currently on, so the caller must
    ''' already have called MoveNext. Any exception while reading a column is logged and yields
    ''' Nothing instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaConfSollecito(ByVal RigheDati As IEnumerator, ByVal ListaTesti As ArrayList) As ConfSollecito
        Try
            Dim ConfSollecito As New ConfSollecito
            ConfSollecito.Chiave = RigheDati.Current("CHIAVE")
            ConfSollecito.Livello = RigheDati.Current("LIVELLO")
            ConfSollecito.TipoPag = RigheDati.Current("TIPOPAG")
            ConfSollecito.LocEstEu = RigheDati.Current("LOCESTEU")
            ConfSollecito.Nazione = RigheDati.Current("NAZIONE")
            ConfSollecito.Causale = RigheDati.Current("CAUSALE")
            ConfSollecito.TipoCaus = RigheDati.Current("TIPOCAUS")
            ConfSollecito.Giorni = RigheDati.Current("GIORNI")
            ConfSollecito.TipoDoc = RigheDati.Current("TIPODOC")
            ConfSollecito.UsrNotificaErroreReport = RigheDati.Current("USRNOTERREPORT")
            ' ArrayList.Clone makes a shallow copy, so each configuration gets its own list even
            ' when the caller reuses ListaTesti; a missing list becomes an empty one so
            ' TestiInLingua is never Nothing.
            If ListaTesti IsNot Nothing Then
                ConfSollecito.TestiInLingua = ListaTesti.Clone
            Else
                ConfSollecito.TestiInLingua = New ArrayList
            End If
            Return ConfSollecito
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates with no transaction, and closes the connection; on
    ''' error it logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaConfSollecito(ByVal Chiave As Integer, ByVal RecuperaTestiInLingua As Boolean) As ConfSollecito
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ok As ConfSollecito = RecuperaConfSollecito(DBData, DBDataTran, Chiave, RecuperaTestiInLingua)
            DBData.Close()
            Return ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception is raised after Open but before the explicit
            ' Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing as the transaction makes the core overload build its command without one.
    ''' </summary>
    Public Function RecuperaConfSollecito(ByRef DBData As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaTestiInLingua As Boolean) As ConfSollecito
        Try
            Return RecuperaConfSollecito(DBData, Nothing, Chiave, RecuperaTestiInLingua)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty new ConfSollecito, not Nothing, when no active row for this company matches
    ''' Chiave; Nothing is returned only on error.
    ''' </summary>
    Public Function RecuperaConfSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaTestiInLingua As Boolean) As ConfSollecito
        Try
            ' The single ? placeholder is bound positionally to the parameter added below; ODBC
            ' ignores the "@DITTA" name. Chiave is an Integer, so it is concatenated directly.
            Dim Sql As String = "SELECT * FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Chiave
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            ' Concatenating with "" turns a Nothing company code into an empty string, which then
            ' matches rows with an empty DITTA.
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DA As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DA.Fill(DT)

            Dim Rows As IEnumerator = DT.Rows.GetEnumerator
            Dim ConfSollecito As New ConfSollecito
            Dim FunzioniLingue As New FunzioniLingue(Login)
            Dim ListaTesti As New ArrayList
            ' If several rows matched, each pass overwrites ConfSollecito, so the last row read is
            ' returned. Language texts are loaded per row, and only when requested, from
            ' dt_scad_solp_conf_desc using that row's CHIAVE.
            While Rows.MoveNext
                If RecuperaTestiInLingua = True Then
                    ListaTesti = FunzioniLingue.RecuperaListaLingue(DBData, DBDataTran, "dt_scad_solp_conf_desc", Rows.Current("CHIAVE"), True)
                End If
                ConfSollecito = RiempiStrutturaConfSollecito(Rows, ListaTesti)
            End While
            Return ConfSollecito
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and returns the per-TIPOPAG maximum levels, or Nothing on error.
    ''' </summary>
    Public Function RecuperaLivelliMassimiSollecito() As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ok As Hashtable = RecuperaLivelliMassimiSollecito(DBData, DBDataTran)
            DBData.Close()
            Return ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaLivelliMassimiSollecito(ByRef DBData As OdbcConnection) As Hashtable
        Try
            Return RecuperaLivelliMassimiSollecito(DBData, Nothing)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaLivelliMassimiSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Hashtable
        Try
            ' Grouping by TIPOPAG returns one row per payment code with its highest active LIVELLO
            ' for this company.
            Dim Sql As String = "SELECT TIPOPAG, MAX(LIVELLO) AS LIVELLO FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') GROUP BY TIPOPAG"
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DA As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DA.Fill(DT)

            Dim Rows As IEnumerator = DT.Rows.GetEnumerator
            Dim Ok As New Hashtable
            While Rows.MoveNext
                ' Keys and values are trimmed strings, not numbers; a row with TIPOPAG "BB " and
                ' LIVELLO 3 is stored as key "BB" with value "3". The ContainsKey check skips
                ' codes that collapse to the same key after trimming, keeping the first one read.
                If Ok.ContainsKey((Rows.Current("TIPOPAG") & "").Trim) = False Then Ok.Add((Rows.Current("TIPOPAG") & "").Trim, (Rows.Current("LIVELLO") & "").Trim)
            End While
            Return Ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Int32.MaxValue on any error, so a caller comparing a level against this maximum
    ''' never finds a level above it.
    ''' </summary>
    Public Function RecuperaLivelloMassimoSollecitoTipoPag(ByVal TipoPag As String) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ok As Integer = RecuperaLivelloMassimoSollecitoTipoPag(DBData, DBDataTran, TipoPag)
            DBData.Close()
            Return ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Int32.MaxValue
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaLivelloMassimoSollecitoTipoPag(ByRef DBData As OdbcConnection, ByVal TipoPag As String) As Integer
        Try
            Return RecuperaLivelloMassimoSollecitoTipoPag(DBData, Nothing, TipoPag)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Int32.MaxValue
        End Try
    End Function

    Public Function RecuperaLivelloMassimoSollecitoTipoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoPag As String) As Integer
        Try
            ' COALESCE turns an empty result into 0, so a TIPOPAG with no active configuration
            ' yields 0 rather than NULL.
            Dim Sql As String = "SELECT COALESCE(MAX(LIVELLO), 0) AS LIVELLO FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND TIPOPAG = '" & Utility.ValidateString(If(TipoPag, "").Trim, MatchType.NoSymbol) & "'"
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' Starts at Int32.MaxValue and keeps it when the scalar comes back as an empty string;
            ' otherwise the text is parsed, so a stored maximum of 2 returns 2.
            Dim Ok As Integer = Int32.MaxValue
            Dim Risultato As String = (Cmd.ExecuteScalar & "").Trim
            If Risultato <> "" Then
                Ok = Integer.Parse(Risultato)
            End If
            Return Ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Int32.MaxValue
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and returns the sorted set of levels in use, or Nothing on error.
    ''' </summary>
    Public Function RecuperaLivelliSollecitoPossibili() As SortedList(Of Integer, Integer)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ok As SortedList(Of Integer, Integer) = RecuperaLivelliSollecitoPossibili(DBData, DBDataTran)
            DBData.Close()
            Return ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaLivelliSollecitoPossibili(ByRef DBData As OdbcConnection) As SortedList(Of Integer, Integer)
        Try
            Return RecuperaLivelliSollecitoPossibili(DBData, Nothing)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaLivelliSollecitoPossibili(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As SortedList(Of Integer, Integer)
        Try
            ' DISTINCT guarantees each level appears once, which the SortedList.Add below relies
            ' on, since Add throws on a duplicate key.
            Dim Sql As String = "SELECT DISTINCT LIVELLO FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DA As OdbcDataAdapter = New OdbcDataAdapter(Cmd)
            Dim DT As New DataTable
            DA.Fill(DT)

            Dim Rows As IEnumerator = DT.Rows.GetEnumerator
            Dim Ok As New SortedList(Of Integer, Integer)
            While Rows.MoveNext
                ' Each level is both key and value, so the list acts as a sorted set.
                Ok.Add(Rows.Current("LIVELLO"), Rows.Current("LIVELLO"))
            End While
            ' Level 0 is always present even when no configuration uses it; stored levels 1 and 3
            ' produce {0, 1, 3}.
            If Ok.ContainsKey(0) = False Then Ok.Add(0, 0)
            Return Ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and reports whether another configuration already has the same
    ''' combination of fields; returns Errore on failure.
    ''' </summary>
    Public Function ControllaConfigurazioneUnivoca(ByVal Livello As Integer, ByVal TipoPag As String, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String, ByVal TipoCaus As String, ByVal ChiaveDaEscludere As Integer) As TelnoVan.TelnoVan.stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ok As TelnoVan.TelnoVan.stResult = ControllaConfigurazioneUnivoca(DBData, DBDataTran, Livello, TipoPag, LocEstEu, Nazione, Causale, TipoCaus, ChiaveDaEscludere)
            DBData.Close()
            Return ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ControllaConfigurazioneUnivoca(ByRef DBData As OdbcConnection, ByVal Livello As Integer, ByVal TipoPag As String, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String, ByVal TipoCaus As String, ByVal ChiaveDaEscludere As Integer) As TelnoVan.TelnoVan.stResult
        Try
            Return ControllaConfigurazioneUnivoca(DBData, Nothing, Livello, TipoPag, LocEstEu, Nazione, Causale, TipoCaus, ChiaveDaEscludere)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    Public Function ControllaConfigurazioneUnivoca(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Livello As Integer, ByVal TipoPag As String, ByVal LocEstEu As FunzioniAnagrafiche.LocaEst, ByVal Nazione As Integer, ByVal Causale As String, ByVal TipoCaus As String, ByVal ChiaveDaEscludere As Integer) As TelnoVan.TelnoVan.stResult
        Try
            ' Unlike the other reads, this count does not filter on STATO, so annulled rows also
            ' count as duplicates.
            Dim Sql As String = "SELECT COUNT(*) FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            Sql = Sql & " AND LIVELLO = " & Livello
            Sql = Sql & " AND TIPOPAG = '" & Utility.ValidateString(If(TipoPag, "").Trim, MatchType.NoSymbol) & "'"
            Sql = Sql & " AND LOCESTEU = " & LocEstEu
            Sql = Sql & " AND NAZIONE = " & Nazione
            Sql = Sql & " AND CAUSALE = '" & Utility.ValidateString(If(Causale, "").Trim, MatchType.NoSymbol) & "'"
            Sql = Sql & " AND TIPOCAUS = '" & Utility.ValidateString(If(TipoCaus, "").Trim, MatchType.NoSymbol) & "'"
            ' A ChiaveDaEscludere of 0 or less compares against every row, for a record not yet
            ' saved; a positive key leaves that row out so a record being edited does not match
            ' itself, for example 15 adds CHIAVE <> 15.
            If ChiaveDaEscludere > 0 Then
                Sql = Sql & " AND CHIAVE <> " & ChiaveDaEscludere
            End If

            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' Any count above zero means the combination already exists and yields
            ' ValoreDuplicato; zero yields Ok.
            If Cmd.ExecuteScalar > 0 Then Return TelnoVan.TelnoVan.stResult.ValoreDuplicato Else Return TelnoVan.TelnoVan.stResult.Ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of active configurations for TipoPag, or -1 when the connection or query
    ''' fails.
    ''' </summary>
    Public Function ControllaPresenzaConfigurazioniPerTipoPag(ByVal TipoPag As String) As Integer
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            Dim ok As Integer = ControllaPresenzaConfigurazioniPerTipoPag(DBData, DBDataTran, TipoPag)
            DBData.Close()
            Return ok
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ControllaPresenzaConfigurazioniPerTipoPag(ByRef DBData As OdbcConnection, ByVal TipoPag As String) As Integer
        Try
            Return ControllaPresenzaConfigurazioniPerTipoPag(DBData, Nothing, TipoPag)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return 0
        End Try
    End Function

    Public Function ControllaPresenzaConfigurazioniPerTipoPag(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipoPag As String) As Integer
        Try
            ' TipoPag is trimmed and passed through Utility.ValidateString before being placed
            ' inside quotes, with Nothing treated as an empty string.
            Dim Sql As String = "SELECT COUNT(*) FROM dt_scad_solp_conf WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND TIPOPAG= '" & Utility.ValidateString(If(TipoPag, "").Trim, MatchType.NoSymbol) & "'"
            Dim Cmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Cmd = New OdbcCommand(Sql, DBData)
            Else
                Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            End If
            Cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' The COUNT(*) scalar is converted implicitly to the Integer return type.
            Return Cmd.ExecuteScalar
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the annulment inside its own transaction, committing only when the core overload
    ''' succeeds.
    ''' </summary>
    Public Function AnnullaConfSollecito(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The core overload reports failure by returning False rather than throwing, so that
            ' result is turned into an exception here to reach the rollback in the Catch.
            If AnnullaConfSollecito(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_AnnullaConfSollecito_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Annuls a configuration by setting STATO to "A" for the given CHIAVE, inside the caller's
    ''' connection and transaction.
    ''' </summary>
    Public Function AnnullaConfSollecito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            ' The license is checked before any write, and failure goes through the same log and
            ' False path as a database error.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim WhereFields As New Collections.Specialized.StringCollection
            WhereFields.Add("CHIAVE=" & Chiave)
            ' Exactly one row must be flagged; a result of 0 for a missing key, or more than one,
            ' raises an exception so the outer overload rolls back.
            If Utility.SetFlag(DBData, DBDataTran, "dt_scad_solp_conf", "A", "STATO", WhereFields) <> 1 Then Throw New Exception("er_AnnullaConfSollecito_" & Chiave)

            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors AnnullaConfSollecito: it opens a connection, starts a transaction, and commits only
    ''' when the core overload returns True.
    ''' </summary>
    Public Function RipristinaConfSollecito(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False result from the core overload is turned into an exception so the Catch rolls
            ' the transaction back.
            If RipristinaConfSollecito(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_RipristinaConfSollecito_" & Chiave)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region
End Class
