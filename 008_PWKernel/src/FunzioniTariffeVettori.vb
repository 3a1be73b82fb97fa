' Reads, checks, creates and updates carrier tariff headers in dt_tarifvett_head, with their dated
' validity rows in dt_tarifvett_rows. Most operations come as three overloads. The first opens its
' own ODBC connection from Login.DBAziendaString, the second takes an open connection, and the
' third also takes a transaction; the first two forward to the third, passing Nothing where no
' transaction exists. The create, update and delete wrappers open a transaction, commit when the
' inner call succeeds and roll back otherwise. Every catch block logs through Utility.LogRecord
' and returns Nothing, False or -1 instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTariffeVettori
    ''' <summary>
    ''' Supplies the connection string, company code (Azienda), user, program name and session ID,
    ''' which the methods below use in SQL and in logging.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Helper built from the same login; used here to validate strings for SQL, test dates, read
    ''' single column values and log errors.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' The login must be set before any other call, because every method reads it for the
    ''' connection string and the company filter.
    ''' </summary>
    Public Sub New(LoginValue As StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#Region "Costanti e Oggetti Interfaccia"
    ''' <summary>
    ''' Fixed order of destination types, from Cliesped down to Nazione, held once and shared by all
    ''' instances.
    ''' </summary>
    Private Shared ReadOnly _ordineControlloDestinazioni As List(Of TipoDestinazione) = _
        New List(Of TipoDestinazione) From {TipoDestinazione.Cliesped, TipoDestinazione.Cliefatt, TipoDestinazione.Radiale, TipoDestinazione.Provincia, TipoDestinazione.Regione, TipoDestinazione.Nazione}
    ''' <summary>
    ''' Returns the shared list itself, so a caller that adds, removes or reorders items changes the
    ''' order seen by every other caller.
    ''' </summary>
    Public Shared ReadOnly Property ORDINE_CONTROLLO_DESTINAZIONI() As List(Of TipoDestinazione)
        Get
            Return _ordineControlloDestinazioni
        End Get
    End Property
#End Region

#Region "Classi Strutturate"
#End Region

#Region "Classi di utilita'"
    ''' <summary>
    ''' Builds a TariffaVettore from the row the enumerator currently points to, so the caller must
    ''' already have had MoveNext return True. A missing column or a failed conversion is logged and
    ''' yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaTariffaVettore(RigheDati As IEnumerator) As TariffaVettore
        Try
            Return New TariffaVettore With {.Chiave = RigheDati.Current("CHIAVE"), _
                                            .Descrizione = RigheDati.Current("DESCRIZIONE"), _
                                            .Valuta = RigheDati.Current("VALUTA"), _
                                            .Magazzino = RigheDati.Current("MAGAZZINO"), _
                                            .CodiceFornitore = RigheDati.Current("CODICEFORNITORE"), _
                                            .CodiceProdotto = RigheDati.Current("CODICEPRODOTTO"), _
                                            .TipoRiga = RigheDati.Current("TIPORIGA")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Opens a connection, reads without a transaction and closes the connection again.
    ''' </summary>
    Public Function RecuperaTariffaVettore(Chiave As Integer) As TariffaVettore
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As TariffaVettore
            Dim DBDatatran As OdbcTransaction = Nothing
            Risultato = RecuperaTariffaVettore(DBData, DBDatatran, Chiave)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception skipped the explicit Close above; the state
            ' check avoids a second close on the normal path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reuses the caller's open connection and leaves it open when it returns.
    ''' </summary>
    Public Function RecuperaTariffaVettore(ByRef DBData As OdbcConnection, Chiave As Integer) As TariffaVettore
        Try
            Dim DBDatatran As OdbcTransaction = Nothing
            Return RecuperaTariffaVettore(DBData, DBDatatran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core header lookup by key, limited to rows whose DITTA is null, empty or the login's
    ''' company.
    ''' </summary>
    Public Function RecuperaTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, Chiave As Integer) As TariffaVettore
        Try
            Dim SQL As String = "SELECT * FROM dt_tarifvett_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & CStr(Chiave)
            Dim Comando As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must be enlisted in it, so the
            ' three-argument constructor is used whenever a transaction is given.
            If DBDatatran Is Nothing Then
                Comando = New OdbcCommand(SQL, DBData)
            Else
                Comando = New OdbcCommand(SQL, DBData, DBDatatran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Righe As IEnumerator(Of DataRow) = Tabella.Rows.GetEnumerator()
            Dim Risultato As TariffaVettore
            Risultato = Nothing
            ' If several rows match, for example the same CHIAVE once with an empty DITTA and once
            ' with the company code, each row overwrites the previous one and the last row read is
            ' returned. No match leaves Nothing.
            While Righe.MoveNext()
                Risultato = RiempiStrutturaTariffaVettore(Righe)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the tariff header that owns a given validity row, on a connection of its own.
    ''' </summary>
    Public Function RecuperaInformazioniTariffaVettoreDaChiaveRiga(Chiave As Integer) As TariffaVettore
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As TariffaVettore = RecuperaInformazioniTariffaVettoreDaChiaveRiga(DBData, Chiave)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaInformazioniTariffaVettoreDaChiaveRiga(ByRef DBdata As OdbcConnection, Chiave As Integer) As TariffaVettore
        Try
            ' Gets the owning header key through Utility.GetCodeValue on dt_tarifvett_rows with
            ' Chiave, CHIAVE and CHIAVETARIFFA, then loads that header. A value that CInt cannot
            ' convert throws and is logged, giving Nothing.
            Dim ChiaveTariffa As Integer = CInt(Utility.GetCodeValue(DBdata, "dt_tarifvett_rows", Chiave, "CHIAVE", "CHIAVETARIFFA", False, Nothing, "", -1))
            Dim DBDatatran As OdbcTransaction = Nothing
            Return RecuperaTariffaVettore(DBdata, DBDatatran, ChiaveTariffa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the tariff for a carrier, warehouse and currency, on a connection of its own.
    ''' </summary>
    Public Function RecuperaTariffaDaVettoreMagazzinoValuta(CodVettore As String, CodMagazzino As String, Valuta As String, ValiditaAl As Integer) As TariffaVettore
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As TariffaVettore
            Dim DBDatatran As OdbcTransaction = Nothing
            Risultato = RecuperaTariffaDaVettoreMagazzinoValuta(DBData, DBDatatran, CodVettore, CodMagazzino, Valuta, ValiditaAl)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaTariffaDaVettoreMagazzinoValuta(ByRef DBdata As OdbcConnection, CodVettore As String, CodMagazzino As String, Valuta As String, ValiditaAl As Integer) As TariffaVettore
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaTariffaDaVettoreMagazzinoValuta(DBdata, DBdataTran, CodVettore, CodMagazzino, Valuta, ValiditaAl)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches headers on CODICEFORNITORE, MAGAZZINO and VALUTA within the company scope, then
    ''' filters them by validity date.
    ''' </summary>
    Public Function RecuperaTariffaDaVettoreMagazzinoValuta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, CodVettore As String, CodMagazzino As String, Valuta As String, ValiditaAl As Integer) As TariffaVettore
        Try
            Dim Elenco As New ArrayList
            Dim SQL As String = "SELECT * FROM dt_tarifvett_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Each code is passed through ValidateString with MatchType.SQL before being placed in
            ' quotes.
            SQL = SQL & " AND CODICEFORNITORE='" & Utility.ValidateString(CodVettore, MatchType.SQL) & "'"
            SQL = SQL & " AND MAGAZZINO='" & Utility.ValidateString(CodMagazzino, MatchType.SQL) & "'"
            SQL = SQL & " AND VALUTA='" & Utility.ValidateString(Valuta, MatchType.SQL) & "'"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQL, DBdata)
            Else
                Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim Adattatore As New OdbcDataAdapter(Comando)
            Dim Tabella As New DataTable
            Adattatore.Fill(Tabella)
            Dim Righe As IEnumerator(Of DataRow) = Tabella.Rows.GetEnumerator()
            Dim Risultato As TariffaVettore
            Risultato = Nothing
            ' Later valid rows overwrite earlier ones, so the last valid match in table order is
            ' returned. With rows A valid and B not valid, A is returned; with both valid, B is
            ' returned.
            While Righe.MoveNext()
                Dim Valida As Boolean = True
                ' The date check runs only when ValiditaAl, as text, passes Utility.IsDate.
                ' Otherwise every matching header counts as valid. Each check is a separate query
                ' on the same connection and transaction.
                If Utility.IsDate(CStr(ValiditaAl)) Then Valida = ControllaValiditaListinoInData(DBdata, DBdataTran, CInt(Righe.Current("CHIAVE")), ValiditaAl)
                If Valida Then Risultato = RiempiStrutturaTariffaVettore(Righe)
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False on any error as well, so a failure looks the same as "no validity row covers
    ''' the date".
    ''' </summary>
    Public Function ControllaValiditaListinoInData(ChiaveTariffa As Integer, ValiditaAl As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As Boolean
            Dim DBDatatran As OdbcTransaction = Nothing
            Risultato = ControllaValiditaListinoInData(DBData, DBDatatran, ChiaveTariffa, ValiditaAl)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ControllaValiditaListinoInData(ByRef DBdata As OdbcConnection, ChiaveTariffa As Integer, ValiditaAl As Integer) As Boolean
        Try
            Dim DBdataTran As OdbcTransaction = Nothing
            Return ControllaValiditaListinoInData(DBdata, DBdataTran, ChiaveTariffa, ValiditaAl)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts the tariff's validity rows whose VALIDITADA to VALIDITAA range contains ValiditaAl.
    ''' BETWEEN includes both ends: with a range from 100 to 200, a value of 200 counts and 201 does
    ''' not. ValiditaAl must use the same integer encoding as those columns.
    ''' </summary>
    Public Function ControllaValiditaListinoInData(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTariffa As Integer, ValiditaAl As Integer) As Boolean
        Try
            Dim SQL As String = "SELECT COUNT(*) FROM dt_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            SQL = SQL & " AND CHIAVETARIFFA=" & CStr(ChiaveTariffa) & " AND " & CStr(ValiditaAl) & " BETWEEN VALIDITADA AND VALIDITAA"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(SQL, DBdata)
            Else
                Comando = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' ExecuteScalar returns an Object, so this comparison with 0 depends on late-bound
            ' conversion of the count.
            If Comando.ExecuteScalar() > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when no other header in the company scope has the same warehouse and supplier.
    ''' </summary>
    Public Function ControllaUnivocoTariffa(magazzino As String, fornitore As String, chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As Boolean
            Dim DBDatatran As OdbcTransaction = Nothing
            Risultato = ControllaUnivocoTariffa(DBData, DBDatatran, magazzino, fornitore, chiave)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function ControllaUnivocoTariffa(ByRef DBData As OdbcConnection, magazzino As String, fornitore As String, chiave As Integer) As Boolean
        Try
            Dim DBDatatran As OdbcTransaction = Nothing
            Return ControllaUnivocoTariffa(DBData, DBDatatran, magazzino, fornitore, chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ControllaUnivocoTariffa(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, magazzino As String, fornitore As String, chiave As Integer) As Boolean
        Try
            Dim SQL As String = " SELECT COUNT(*) FROM dt_tarifvett_head WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' A positive chiave excludes the header being edited. With 0 or a negative value every
            ' header counts, which suits a header that does not exist yet. For example, editing
            ' header 5 when only header 5 has that pair gives a count of 0 and returns True.
            If chiave > 0 Then SQL = SQL & " AND CHIAVE <> " & CStr(chiave)
            SQL = SQL & " AND MAGAZZINO='" & Utility.ValidateString(magazzino, MatchType.SQL) & "'"
            SQL = SQL & " AND CODICEFORNITORE= '" & Utility.ValidateString(fornitore, MatchType.SQL) & "'"
            Dim Comando As OdbcCommand = Nothing
            If DBDatatran Is Nothing Then
                Comando = New OdbcCommand(SQL, DBData)
            Else
                Comando = New OdbcCommand(SQL, DBData, DBDatatran)
            End If
            ' Any clashing header gives False. An exception also gives False, so callers cannot
            ' tell an error apart from a duplicate.
            If Comando.ExecuteScalar() > 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a header in a transaction of its own and returns the new key, or -1 when anything
    ''' fails.
    ''' </summary>
    Public Function CreaTariffaVettore(descrizione As String, valuta As String, magazzino As String, codicefornitore As String, codiceprodotto As String, tiporiga As TipoRigaCicloAttivo) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDatatran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDatatran = DBData.BeginTransaction()
            Dim NuovaChiave As Integer = CreaTariffaVettore(DBData, DBDatatran, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga)
            ' The inner call returns -1 on error and 0 when the key cannot be read back. Both
            ' cases raise here, so the insert is rolled back.
            If Not (NuovaChiave > 0) Then Throw New Exception("er_CreaTariffaVettore")
            DBDatatran.Commit()
            DBData.Close()
            Return NuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback runs before Finally closes the connection. If Open or BeginTransaction
            ' failed, the transaction is still Nothing and nothing is rolled back.
            If DBDatatran IsNot Nothing Then DBDatatran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Needs an active transaction, because both commands are always built with DBDatatran. The row
    ''' is stamped with the session ID in USERINUSE, the timestamp, the user, the program and the
    ''' company. INUSE is set to 0 and STATO to empty.
    ''' </summary>
    Public Function CreaTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, descrizione As String, valuta As String, magazzino As String, codicefornitore As String, codiceprodotto As String, tiporiga As TipoRigaCicloAttivo) As Integer
        Try
            Dim SQL As String = "INSERT INTO dt_tarifvett_head (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DESCRIZIONE, VALUTA, MAGAZZINO, CODICEFORNITORE, CODICEPRODOTTO,TIPORIGA)"
            SQL = SQL & " VALUES(0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '', "
            ' The new CHIAVE is computed inside the INSERT as the highest key in the whole table
            ' plus one, across all companies, or 1 when the table is empty. For example, a highest
            ' key of 41 gives 42.
            SQL &= " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_tarifvett_head AS NEWK),"
            ' Appending an empty string turns a Nothing argument into an empty string before Trim,
            ' so missing text is stored as empty.
            SQL = SQL & " '" & Utility.ValidateString((descrizione & "").Trim(), MatchType.SQL) & "',"
            SQL = SQL & " '" & Utility.ValidateString((valuta & "").Trim(), MatchType.SQL) & "',"
            SQL = SQL & " '" & Utility.ValidateString((magazzino & "").Trim(), MatchType.SQL) & "',"
            SQL = SQL & " '" & Utility.ValidateString((codicefornitore & "").Trim(), MatchType.SQL) & "',"
            SQL = SQL & " '" & Utility.ValidateString((codiceprodotto & "").Trim(), MatchType.SQL) & "',"
            ' CStr on the enum gives its numeric value, which is stored here as quoted text.
            SQL = SQL & " '" & Utility.ValidateString((CStr(tiporiga) & "").Trim(), MatchType.SQL) & "'"
            SQL &= ")"
            Dim Comando As New OdbcCommand(SQL, DBData, DBDatatran)
            ' Exactly one inserted row is expected; any other count raises an error, which is
            ' logged and returns -1.
            If Not (Comando.ExecuteNonQuery() = 1) Then Throw New Exception("er_Inserisci")
            Dim NuovaChiave As Integer = 0
            ' Reads the key back as the highest CHIAVE stamped with this session's ID. Running
            ' inside the same transaction lets the query see the uncommitted row.
            SQL = "SELECT MAX(CHIAVE) FROM dt_tarifvett_head WHERE USERINUSE='" & Login.SessionID & "'"
            Comando = New OdbcCommand(SQL, DBData, DBDatatran)
            Dim Valore As String = Comando.ExecuteScalar() & ""
            ' An empty result leaves 0, which the wrapper treats as failure.
            If Valore <> "" Then NuovaChiave = Integer.Parse(Valore)
            Return NuovaChiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates a header in a transaction of its own; returns True only after a commit.
    ''' </summary>
    Public Function ModificaTariffaVettore(chiavetariffa As Integer, descrizione As String, valuta As String, magazzino As String, codicefornitore As String, codiceprodotto As String, tiporiga As TipoRigaCicloAttivo) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDatatran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDatatran = DBData.BeginTransaction()
            If Not ModificaTariffaVettore(DBData, DBDatatran, chiavetariffa, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga) Then Throw New Exception("er_ModificaListino")
            DBDatatran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDatatran IsNot Nothing Then DBDatatran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only the audit fields, DESCRIZIONE, TIPORIGA and CODICEPRODOTTO are set. The valuta,
    ''' magazzino and codicefornitore arguments do not appear in the statement, and the WHERE clause
    ''' uses the key alone.
    ''' </summary>
    Public Function ModificaTariffaVettore(ByRef DBData As OdbcConnection, ByRef DBDatatran As OdbcTransaction, chiavetariffa As Integer, descrizione As String, valuta As String, magazzino As String, codicefornitore As String, codiceprodotto As String, tiporiga As TipoRigaCicloAttivo) As Boolean
        Try
            Dim SQL As String = "UPDATE dt_tarifvett_head"
            SQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE='" & Login.Utente & "',"
            SQL = SQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQL = SQL & " DESCRIZIONE='" & Utility.ValidateString(descrizione, MatchType.SQL) & "',"
            ' TIPORIGA is written as the enum's numeric value, without quotes.
            SQL = SQL & " TIPORIGA=" & CStr(tiporiga) & ","
            SQL = SQL & " CODICEPRODOTTO='" & Utility.ValidateString(codiceprodotto, MatchType.SQL) & "'"
            SQL = SQL & " WHERE CHIAVE=" & CStr(chiavetariffa)
            Dim Comando As New OdbcCommand(SQL, DBData, DBDatatran)
            ' Exactly one row must change. An unknown key, which changes zero rows, raises an
            ' error that is logged here and returns False, and the wrapper then rolls back.
            If Not (Comando.ExecuteNonQuery() = 1) Then Throw New Exception("er_update_dt_tarifvett_head_" & CStr(chiavetariffa))
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forwards the key, destination type and code, control type and validity to the transactional
    ''' overload, and commits only when it returns True.
    ''' </summary>
    Public Function EliminaListino(chiave As Integer, tipodestinazione As TipoDestinazione, codicedestinazione As String, tipocontrollo As TipoControllo, Validita As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDatatran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDatatran = DBData.BeginTransaction()
            Dim Esito As Boolean = EliminaListino(DBData, DBDatatran, chiave, tipodestinazione, codicedestinazione, tipocontrollo, Validita)
            If Not Esito Then Throw New Exception("er_EliminaListino_" & CStr(chiave))
            DBDatatran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' Here the rollback runs before logging, so it is attempted even if logging throws.
            If DBDatatran IsNot Nothing Then DBDatatran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
