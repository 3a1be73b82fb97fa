' Reads, inserts, updates and deletes rows of the dt_cespiti_ric table through ODBC, on behalf of
' the user described by Login. Most operations come as a public wrapper that opens its own
' connection from Login.DBAziendaString, starts a transaction when it writes, calls the overload
' that takes an already open connection and optional transaction, and then commits or rolls back
' and closes the connection in Finally. Each overload that takes a connection builds SQL with
' positional ? markers and gathers the values in the same order for AggiungiParametriRichiesta; a
' caller that passes its own connection and transaction must commit them itself. Exceptions are
' logged through Utility.LogRecord and turned into Nothing, -1 or False rather than passed to the
' caller. The UsaDitta and ConDitta variants limit rows to one company code, while rows whose
' DITTA is null or empty still match any company.
Imports System.Data.Odbc

Partial Public Class FunzioniCespiti

    ''' <summary>
    ''' Session data read by every method here: the user name for audit columns and logging, the
    ''' program name, the company code for DITTA filters, and the connection strings for the company
    ''' and archive databases.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from the same Login in the constructor; in this file it is used to log every caught
    ''' exception.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

#Region "Costruttore"
    ''' <summary>
    ''' Crea un'istanza della classe
    ''' </summary>
    ''' <param name="LoginValue">Informazioni utente</param>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        ' Both fields are set here and nowhere else in this file, and every catch block
        ' dereferences Utility and Login.Utente, so an instance must always be created through
        ' this constructor.
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub
#End Region

    ''' <summary>
    ''' Aggiunge al comando i valori dei parametri nell'ordine indicato
    ''' </summary>
    Private Sub AggiungiParametriRichiesta(ByVal DBcomand As OdbcCommand, ByVal Parametri As List(Of String))
        ' ODBC ignores the parameter name and binds by position, so the list order must match the
        ' order of the ? markers in the SQL text exactly; one missing or extra Add shifts every
        ' later value into the wrong column.
        For Each Valore As String In Parametri
            ' A Nothing value is sent as an empty string. For example, an UtenteAssegnato of
            ' Nothing is stored as '' rather than as a null parameter.
            DBcomand.Parameters.AddWithValue("?", If(Valore, ""))
        Next
    End Sub

#Region "Nuova Richiesta"
    ''' <summary>
    ''' Compila la struttura a partire dalla riga sul DB
    ''' </summary>
    Private Function RiempiStrutturaNuovaRichiesta(ByVal RigheDati As System.Collections.IEnumerator) As NuovaRichiesta
        ' Reads the row the enumerator currently points at, so the caller must already have called
        ' MoveNext and got True. Any failure while reading or converting a column is logged and
        ' Nothing is returned in place of a partly filled structure.
        Try
            Dim StrutturaRichiesta As New NuovaRichiesta()
            StrutturaRichiesta.Chiave = RigheDati.Current.Item("CHIAVE")
            StrutturaRichiesta.DataImmissione = RigheDati.Current.Item("DATAIMMISSIONE")
            StrutturaRichiesta.DataAssegnazione = RigheDati.Current.Item("DATAASSEGNAZIONE")
            StrutturaRichiesta.UtenteImmissione = RigheDati.Current.Item("UTENTEIMMISSIONE")
            StrutturaRichiesta.UtenteAssegnato = RigheDati.Current.Item("UTENTEASSEGNATO")
            StrutturaRichiesta.Oggetto = RigheDati.Current.Item("OGGETTO")
            StrutturaRichiesta.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            StrutturaRichiesta.DataRilascio = RigheDati.Current.Item("DATARILASCIO")
            StrutturaRichiesta.UtenteRilascio = RigheDati.Current.Item("UTENTERILASCIO")
            ' The stored value is compared by value against each enum member through late binding,
            ' and the matching member is copied into the structure.
            Select Case RigheDati.Current.Item("STATORICHIESTA")
                Case StatoRichiesta.Assegnata
                    StrutturaRichiesta.StatoRichiesta = StatoRichiesta.Assegnata
                Case StatoRichiesta.Approvata
                    StrutturaRichiesta.StatoRichiesta = StatoRichiesta.Approvata
                Case StatoRichiesta.NonApprovata
                    StrutturaRichiesta.StatoRichiesta = StatoRichiesta.NonApprovata
                Case StatoRichiesta.Rilasciata
                    StrutturaRichiesta.StatoRichiesta = StatoRichiesta.Rilasciata
                ' Any stored value that matches none of the four members above, such as an
                ' unexpected code, is read as Nuova.
                Case Else
                    StrutturaRichiesta.StatoRichiesta = StatoRichiesta.Nuova
            End Select
            Return StrutturaRichiesta
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una nuova richiesta
    ''' </summary>
    Public Function RecuperaNuovaRichiesta(ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As NuovaRichiesta
        ' Opens a connection just for this read and takes no transaction, because the query only
        ' reads.
        Dim DBAzienda As New OdbcConnection()
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            ' Passes Nothing as the transaction so the command runs on the connection alone.
            Dim StrutturaNuovaRichiesta As NuovaRichiesta = RecuperaNuovaRichiesta(DBAzienda, Nothing, Chiave, UsaDitta)
            DBAzienda.Close()
            Return StrutturaNuovaRichiesta
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception skipped the Close call inside the Try block.
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una nuova richiesta
    ''' </summary>
    Public Function RecuperaNuovaRichiesta(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As NuovaRichiesta
        Try
            ' Overload for callers that already have an open connection but no transaction.
            Return RecuperaNuovaRichiesta(DBdata, Nothing, Chiave, UsaDitta)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una nuova richiesta
    ''' </summary>
    ''' <param name="DBdata">DB da cui verrà prelevata la richiesta</param>
    ''' <param name="DBdataTran">Transazione di cui il comando verrà eseguito (Può essere nullo)</param>
    Public Function RecuperaNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As NuovaRichiesta
        Try
            Dim Sql As New System.Text.StringBuilder
            Dim Parametri As New List(Of String)
            ' Chiave is an Integer, so it is concatenated as digits: a key of 42 gives "WHERE
            ' CHIAVE=42".
            Sql.Append("SELECT * FROM dt_cespiti_ric WHERE CHIAVE=" & Chiave)
            If UsaDitta Then
                ' Rows with a null or empty DITTA match any company; otherwise the row must belong
                ' to Login.Azienda.
                Sql.Append(" AND ( DITTA IS NULL OR DITTA='' OR DITTA=?)  ")
                Parametri.Add(Login.Azienda)
            End If
            Dim DBCommand As OdbcCommand
            ' A command on a connection with a pending local transaction must be given that
            ' transaction, or ODBC refuses to execute it; hence the two constructors.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql.ToString, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql.ToString, DBdata, DBdataTran)
            End If
            AggiungiParametriRichiesta(DBCommand, Parametri)
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            ' Fill opens and closes the connection itself only when it is closed; here it is
            ' expected to be open already, and it is left open.
            DBAdapter.Fill(DBTable)
            Dim RS As System.Collections.IEnumerator = DBTable.Rows.GetEnumerator
            ' When no row matches, this empty structure is returned rather than Nothing, so
            ' Nothing from these methods means an error and an empty structure means not found.
            Dim StrutturaNuovaRichiesta As New NuovaRichiesta()
            ' Every matching row overwrites the result, so if more than one row matched, the last
            ' one read would be returned. If RiempiStrutturaNuovaRichiesta fails, the result
            ' becomes Nothing.
            While RS.MoveNext
                StrutturaNuovaRichiesta = RiempiStrutturaNuovaRichiesta(RS)
            End While
            Return StrutturaNuovaRichiesta
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una nuova richiesta
    ''' </summary>
    Public Function RecuperaNuovaRichiestaConDitta(ByVal Chiave As Integer, ByVal DittaDaUsare As String) As NuovaRichiesta
        ' Same flow as RecuperaNuovaRichiesta with UsaDitta, except that the company code comes
        ' from the caller instead of Login.Azienda.
        Dim DBAzienda As New OdbcConnection()
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Dim StrutturaNuovaRichiesta As NuovaRichiesta = RecuperaNuovaRichiestaConDitta(DBAzienda, Nothing, Chiave, DittaDaUsare)
            DBAzienda.Close()
            Return StrutturaNuovaRichiesta
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una nuova richiesta
    ''' </summary>
    ''' <param name="DBdata">DB da cui verrà prelevata la richiesta</param>
    Public Function RecuperaNuovaRichiestaConDitta(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal DittaDaUsare As String) As NuovaRichiesta
        Try
            ' Overload for an open connection without a transaction.
            Return RecuperaNuovaRichiestaConDitta(DBdata, Nothing, Chiave, DittaDaUsare)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una nuova richiesta
    ''' </summary>
    ''' <param name="DBdata">DB da cui verrà prelevata la richiesta</param>
    ''' <param name="DBdataTran">Transazione di cui il comando verrà eseguito (Può essere nullo)</param>
    Public Function RecuperaNuovaRichiestaConDitta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DittaDaUsare As String) As NuovaRichiesta
        Try
            Dim Sql As New System.Text.StringBuilder
            Dim Parametri As New List(Of String)
            Sql.Append("SELECT * FROM dt_cespiti_ric WHERE CHIAVE=" & Chiave)
            ' Trim of Nothing gives an empty string, so a Nothing, empty or blank DittaDaUsare
            ' skips the company filter and the row is found by key alone.
            If Trim(DittaDaUsare) <> "" Then
                Sql.Append(" AND ( DITTA IS NULL OR DITTA='' OR DITTA=?)  ")
                Parametri.Add(DittaDaUsare)
            End If
            Dim DBCommand As OdbcCommand
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql.ToString, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql.ToString, DBdata, DBdataTran)
            End If
            AggiungiParametriRichiesta(DBCommand, Parametri)
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)
            Dim RS As System.Collections.IEnumerator = DBTable.Rows.GetEnumerator
            ' As in RecuperaNuovaRichiesta: no row gives an empty structure, while an error gives
            ' Nothing.
            Dim StrutturaNuovaRichiesta As New NuovaRichiesta()
            While RS.MoveNext
                StrutturaNuovaRichiesta = RiempiStrutturaNuovaRichiesta(RS)
            End While
            Return StrutturaNuovaRichiesta
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Inserisci Nuova Richiesta"
    ''' <summary>
    ''' Aggiunge una nuova richiesta.
    ''' </summary>
    ''' <param name="Oggetto">Oggetto della richiesta</param>
    ''' <param name="Descrizione">Descrizione della richiesta</param>
    ''' <returns>Ritorna il numero della richiesta creata o un numero negativo in caso di errore</returns>
    Public Function InserisciNuovaRichiesta(ByVal Oggetto As String, ByVal Descrizione As String, ByVal UsaDitta As Boolean) As Integer
        ' Wraps the insert and the key lookup that follows it in one transaction, so a failure in
        ' either leaves no new row behind.
        Dim DBAzienda As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            ' The transaction is begun on the same connection that is then passed down, so the key
            ' lookup sees the uncommitted insert.
            DBTran = DBAzienda.BeginTransaction()
            Dim NuovaChiave As Integer = InserisciNuovaRichiesta(DBAzienda, DBTran, Oggetto, Descrizione, UsaDitta)
            ' The inner method signals failure with -1, and 0 is not accepted as a key either;
            ' throwing here routes both cases to the rollback below.
            If NuovaChiave <= 0 Then Throw New Exception("Er_InserisciNuovaRichiesta")
            DBTran.Commit()
            DBAzienda.Close()
            Return NuovaChiave
        Catch Err As Exception
            ' DBTran is still Nothing if the failure happened before BeginTransaction, for example
            ' when Open fails, so the rollback is skipped.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge una nuova richiesta.
    ''' </summary>
    ''' <returns>Ritorna il numero della richiesta creata o un numero negativo in caso di errore</returns>
    Public Function InserisciNuovaRichiesta(ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal Oggetto As String,
                                            ByVal Descrizione As String,
                                            ByVal UsaDitta As Boolean) As Integer
        Try
            Dim Parametri As New List(Of String)
            ' All 17 columns are listed explicitly, and the VALUES clause below must supply
            ' exactly 17 values in the same order.
            Dim SQL As String = "INSERT INTO dt_cespiti_ric (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,DATAIMMISSIONE,UTENTEIMMISSIONE,OGGETTO,DESCRIZIONE,STATORICHIESTA,UTENTEASSEGNATO,DATAASSEGNAZIONE,DATARILASCIO,UTENTERILASCIO)"
            ' The first three values reset the in-use columns, the database clock fills PWDATA,
            ' and the two markers receive the user and program name.
            SQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            Parametri.Add(Login.Utente)
            Parametri.Add(Login.ApplicazioneDelTab)
            ' DITTA gets Login.Azienda only when UsaDitta is set; otherwise it is stored as '',
            ' which makes the row visible under every company filter in this class.
            If UsaDitta Then
                SQL &= "?,"
                Parametri.Add(Login.Azienda)
            Else
                SQL &= "'',"
            End If
            ' DATAIMMISSIONE is a quoted text literal from the local clock in invariant culture,
            ' in the form yyyy-MM-dd HH:mm, while PWDATA above comes from the database clock.
            SQL &= "'','" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',?,"
            Parametri.Add(Login.Utente)
            SQL &= "?,"
            Parametri.Add(If(Oggetto, ""))
            SQL &= "?,"
            Parametri.Add(If(Descrizione, ""))
            ' A new request starts with STATORICHIESTA '0' and no assigned user.
            SQL &= "'0',"
            SQL &= "'',"
            ' DATAASSEGNAZIONE and DATARILASCIO are numeric columns, so 00000000 is written as the
            ' number zero, meaning no date yet.
            SQL &= "00000000,"
            SQL &= "00000000,"
            SQL &= "'')"

            ' The parameter list at this point holds 5 values, or 6 when UsaDitta is set, in the
            ' order of the markers above.
            Dim DBcomand As OdbcCommand
            If DBdataTran Is Nothing Then
                DBcomand = New OdbcCommand(SQL, DBdata)
            Else
                DBcomand = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            AggiungiParametriRichiesta(DBcomand, Parametri)
            ' Any row count other than one is treated as a failure and ends in the catch block,
            ' which returns -1.
            If DBcomand.ExecuteNonQuery <> 1 Then Throw New Exception()

            ' The new request's number is the highest CHIAVE written by this user and program,
            ' read on this connection and transaction right after the insert. Callers treat it as
            ' the key of the row just added.
            DBcomand = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_cespiti_ric WHERE PWUTENTE=? AND PWPROGRAMMA=? AND UTENTEIMMISSIONE=?", DBdata, DBdataTran)
            ' The three values match the three markers in the order PWUTENTE, PWPROGRAMMA,
            ' UTENTEIMMISSIONE, which are the same values just written to the row.
            AggiungiParametriRichiesta(DBcomand, New List(Of String) From {Login.Utente, Login.ApplicazioneDelTab, Login.Utente})
            ' ExecuteScalar returns Object, and the implicit conversion to Integer raises an
            ' exception if that is not possible, which also ends in -1.
            Dim NuovaChiave As Integer = DBcomand.ExecuteScalar
            Return NuovaChiave
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' -1 is the error value; the wrapper above and any other caller must test for a result
            ' of zero or less.
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Permette l'inserimento di una nuova richiesta proveniente da una pratica di cespiti
    ''' </summary>
    ''' <param name="Oggetto">Oggetto della richiesta</param>
    ''' <param name="Descrizione">Descrizione della pratica</param>
    ''' <returns>Ritorna il numero della richiesta creata o un numero negativo in caso di errore</returns>
    Public Function InserisciNuovaRichiestaDaInserimentoPratica(ByVal Oggetto As String,
                                                                ByVal Descrizione As String,
                                                                ByVal UtenteImmissione As String,
                                                                ByVal UtenteAssegnato As String,
                                                                ByVal UtenteRilascio As String,
                                                                ByVal UsaDitta As Boolean) As Integer
        ' Same transaction flow as InserisciNuovaRichiesta, for a request created already assigned
        ' and released.
        Dim DBAzienda As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction()
            Dim NuovaChiave As Integer = InserisciNuovaRichiestaDaInserimentoPratica(DBAzienda, DBTran, Oggetto, Descrizione, UtenteImmissione, UtenteAssegnato, UtenteRilascio, UsaDitta)
            ' The error text differs from the plain insert, so the log shows which entry point
            ' failed.
            If NuovaChiave <= 0 Then Throw New Exception("er_InserisciNuovaRichiestaDaInserimentoPratica")
            DBTran.Commit()
            DBAzienda.Close()
            Return NuovaChiave
        Catch Err As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Permette l'inserimento di una nuova richiesta proveniente da una pratica di cespiti
    ''' </summary>
    ''' <param name="Oggetto">Oggetto della richiesta</param>
    ''' <param name="Descrizione">Descrizione della pratica</param>
    ''' <returns>Ritorna il numero della richiesta creata o un numero negativo in caso di errore</returns>
    Public Function InserisciNuovaRichiestaDaInserimentoPratica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Oggetto As String, ByVal Descrizione As String, ByVal UtenteImmissione As String, ByVal UtenteAssegnato As String, ByVal UtenteRilascio As String, ByVal UsaDitta As Boolean) As Integer
        Try
            Dim Parametri As New List(Of String)
            ' Same 17 columns as the plain insert, but the entry, assignment and release users
            ' come from the caller and both dates are filled.
            Dim SQL As String = "INSERT INTO dt_cespiti_ric (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,DATAIMMISSIONE,UTENTEIMMISSIONE,OGGETTO,DESCRIZIONE,STATORICHIESTA,UTENTEASSEGNATO,DATAASSEGNAZIONE,DATARILASCIO,UTENTERILASCIO)"
            SQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            Parametri.Add(Login.Utente)
            Parametri.Add(Login.ApplicazioneDelTab)
            If UsaDitta Then
                SQL &= "?,"
                Parametri.Add(Login.Azienda)
            Else
                SQL &= "'',"
            End If
            SQL &= "'','" & Date.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',?,"
            ' UTENTEIMMISSIONE takes the caller's value here instead of Login.Utente, while
            ' PWUTENTE above still records the logged-in user.
            Parametri.Add(UtenteImmissione)
            SQL &= "?,"
            Parametri.Add(If(Oggetto, ""))
            SQL &= "?,"
            Parametri.Add(If(Descrizione, ""))
            ' The request is stored with STATORICHIESTA '2' instead of the '0' written by the
            ' plain insert.
            SQL &= "'2',"
            SQL &= "?,"
            Parametri.Add(UtenteAssegnato)
            ' Both dates are today's local date formatted as yyyyMMdd and written as unquoted
            ' eight-digit numbers, the same numeric form the plain insert fills with zeros.
            SQL &= System.DateTime.Now.ToString("yyyyMMdd") & ","
            SQL &= System.DateTime.Now.ToString("yyyyMMdd") & ","
            ' Closes the VALUES list with the release user, the last of the 17 values.
            SQL &= "?)"
            Parametri.Add(UtenteRilascio)

            Dim DBcomand As OdbcCommand
            If DBdataTran Is Nothing Then
                DBcomand = New OdbcCommand(SQL, DBdata)
            Else
                DBcomand = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            AggiungiParametriRichiesta(DBcomand, Parametri)
            If DBcomand.ExecuteNonQuery <> 1 Then Throw New Exception()

            DBcomand = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_cespiti_ric WHERE PWUTENTE=? AND PWPROGRAMMA=? AND UTENTEIMMISSIONE=?", DBdata, DBdataTran)
            ' The third filter value must be UtenteImmissione, the value written to that column
            ' above; using Login.Utente here would miss the new row whenever the two differ.
            AggiungiParametriRichiesta(DBcomand, New List(Of String) From {Login.Utente, Login.ApplicazioneDelTab, UtenteImmissione})
            Dim NuovaChiave As Integer = DBcomand.ExecuteScalar
            Return NuovaChiave
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

#Region "Modifica Nuova Richiesta"
    ''' <summary>
    ''' Modifica una nuova richiesta
    ''' </summary>
    Public Function ModificaNuovaRichiesta(ByVal Chiave As Integer,
                                           ByVal Oggetto As String,
                                           ByVal Descrizione As String,
                                           ByVal StatoRichiesta As StatoRichiesta,
                                           ByVal UtenteAssegnato As String,
                                           ByVal DataAssegnazione As Integer,
                                           ByVal DataRilascio As Integer,
                                           ByVal UtenteRilascio As String,
                                           ByVal UtenteImmissione As String,
                                           ByVal UsaDitta As Boolean) As Boolean
        ' Runs the update in its own transaction and returns True only if exactly one row changed.
        Dim DBAzienda As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction()
            ' The exception text includes the key, so updating key 15 logs
            ' er_ModificaNuovaRichiesta_15.
            If ModificaNuovaRichiesta(DBAzienda, DBTran, Chiave, Oggetto, Descrizione, StatoRichiesta, UtenteAssegnato, DataAssegnazione, DataRilascio, UtenteRilascio, UtenteImmissione, UsaDitta) = False Then Throw New Exception("er_ModificaNuovaRichiesta_" & Chiave)
            DBTran.Commit()
            DBAzienda.Close()
            Return True
        Catch Err As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica una nuova richiesta
    ''' </summary>
    Public Function ModificaNuovaRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Oggetto As String, ByVal Descrizione As String, ByVal StatoRichiesta As StatoRichiesta, ByVal UtenteAssegnato As String, ByVal DataAssegnazione As Integer, ByVal DataRilascio As Integer, ByVal UtenteRilascio As String, ByVal UtenteImmissione As String, ByVal UsaDitta As Boolean) As Boolean
        Try
            Dim Parametri As New List(Of String)
            ' Every editable column is overwritten, so a caller that only wants to change one
            ' field must first read the request and pass back all the other current values.
            Dim SQL As String = "UPDATE dt_cespiti_ric SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            Parametri.Add(Login.Utente)
            SQL &= " PWPROGRAMMA=?,"
            Parametri.Add(Login.ApplicazioneDelTab)
            SQL &= " OGGETTO=?,"
            Parametri.Add(If(Oggetto, ""))
            SQL &= " DESCRIZIONE=?,"
            Parametri.Add(If(Descrizione, ""))
            ' The enum is written as its integer inside quotes, so a member whose value is 3 gives
            ' STATORICHIESTA='3', matching the quoted codes used by the inserts.
            SQL &= " STATORICHIESTA='" & CInt(StatoRichiesta) & "',"
            SQL &= " UTENTEASSEGNATO=?,"
            Parametri.Add(UtenteAssegnato)
            ' Both dates are concatenated as unquoted integers; passing 0 stores the same zero
            ' value the plain insert uses for no date.
            SQL &= " DATAASSEGNAZIONE=" & DataAssegnazione & ","
            SQL &= " DATARILASCIO=" & DataRilascio & ","
            SQL &= " UTENTERILASCIO=?,"
            Parametri.Add(UtenteRilascio)
            SQL &= " UTENTEIMMISSIONE=?"
            Parametri.Add(UtenteImmissione)
            ' Chiave is an Integer and goes into the text directly; only string values travel as
            ' parameters.
            SQL &= " WHERE CHIAVE=" & Chiave
            ' The company marker comes after WHERE, so its value is added last, after
            ' UTENTEIMMISSIONE.
            If UsaDitta Then
                SQL &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?)"
                Parametri.Add(Login.Azienda)
            End If

            Dim DBcomand As OdbcCommand
            If DBdataTran Is Nothing Then
                DBcomand = New OdbcCommand(SQL, DBdata)
            Else
                DBcomand = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            AggiungiParametriRichiesta(DBcomand, Parametri)
            ' No matching key, or a row hidden by the DITTA filter, changes zero rows and is
            ' treated as a failure, so the wrapper rolls back and returns False.
            If DBcomand.ExecuteNonQuery <> 1 Then Throw New Exception
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica una nuova richiesta inserendo la ditta da utilizzare
    ''' </summary>
    Public Function ModificaNuovaRichiestaConDitta(ByVal Chiave As Integer,
                                           ByVal Oggetto As String,
                                           ByVal Descrizione As String,
                                           ByVal StatoRichiesta As StatoRichiesta,
                                           ByVal UtenteAssegnato As String,
                                           ByVal DataAssegnazione As Integer,
                                           ByVal DataRilascio As Integer,
                                           ByVal UtenteRilascio As String,
                                           ByVal UtenteImmissione As String,
                                           ByVal DittaDaUsare As String) As Boolean
        ' Same as ModificaNuovaRichiesta with a company code passed by the caller instead of the
        ' UsaDitta flag.
        Dim DBAzienda As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTran = DBAzienda.BeginTransaction()
            ' Uses the same error text as ModificaNuovaRichiesta, so the log does not tell the two
            ' entry points apart.
            If ModificaNuovaRichiestaConDitta(DBAzienda, DBTran, Chiave, Oggetto, Descrizione, StatoRichiesta, UtenteAssegnato, DataAssegnazione, DataRilascio, UtenteRilascio, UtenteImmissione, DittaDaUsare) = False Then Throw New Exception("er_ModificaNuovaRichiesta_" & Chiave)
            DBTran.Commit()
            DBAzienda.Close()
            Return True
        Catch Err As Exception
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica una nuova richiesta inserendo la ditta da utilizzare
    ''' </summary>
    Public Function ModificaNuovaRichiestaConDitta(ByRef DBdata As OdbcConnection,
                                           ByRef DBdataTran As OdbcTransaction,
                                           ByVal Chiave As Integer,
                                           ByVal Oggetto As String,
                                           ByVal Descrizione As String,
                                           ByVal StatoRichiesta As StatoRichiesta,
                                           ByVal UtenteAssegnato As String,
                                           ByVal DataAssegnazione As Integer,
                                           ByVal DataRilascio As Integer,
                                           ByVal UtenteRilascio As String,
                                           ByVal UtenteImmissione As String,
                                           ByVal DittaDaUsare As String) As Boolean
        Try
            Dim Parametri As New List(Of String)
            ' Builds the same UPDATE as ModificaNuovaRichiesta; only the source of the company
            ' filter differs.
            Dim SQL As String = "UPDATE dt_cespiti_ric SET"
            SQL &= " PWDATA=CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE=?,"
            Parametri.Add(Login.Utente)
            SQL &= " PWPROGRAMMA=?,"
            Parametri.Add(Login.ApplicazioneDelTab)
            SQL &= " OGGETTO=?,"
            Parametri.Add(If(Oggetto, ""))
            SQL &= " DESCRIZIONE=?,"
            Parametri.Add(If(Descrizione, ""))
            SQL &= " STATORICHIESTA='" & CInt(StatoRichiesta) & "',"
            SQL &= " UTENTEASSEGNATO=?,"
            Parametri.Add(UtenteAssegnato)
            SQL &= " DATAASSEGNAZIONE=" & DataAssegnazione & ","
            SQL &= " DATARILASCIO=" & DataRilascio & ","
            SQL &= " UTENTERILASCIO=?,"
            Parametri.Add(UtenteRilascio)
            SQL &= " UTENTEIMMISSIONE=?"
            Parametri.Add(UtenteImmissione)
            SQL &= " WHERE CHIAVE=" & Chiave
            ' A blank or Nothing DittaDaUsare drops the company filter, so the update matches the
            ' key alone.
            If Trim(DittaDaUsare) <> "" Then
                SQL &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA=?)  "
                Parametri.Add(DittaDaUsare)
            End If

            Dim DBcomand As OdbcCommand
            If DBdataTran Is Nothing Then
                DBcomand = New OdbcCommand(SQL, DBdata)
            Else
                DBcomand = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            AggiungiParametriRichiesta(DBcomand, Parametri)
            ' Exactly one row must change; otherwise False is returned and the wrapper rolls back.
            If DBcomand.ExecuteNonQuery <> 1 Then Throw New Exception
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Elimina una nuova richiesta"
    ''' <summary>
    ''' Elimina una nuova richiesta
    ''' </summary>
    Public Function EliminaNuovaRichiesta(ByVal Chiave As Integer, ByVal UsaDitta As Boolean) As Boolean
        ' Deleting touches two databases, each with its own connection and transaction, and both
        ' must succeed before either is committed.
        Dim DBAzienda As New OdbcConnection
        Dim DBTranAzienda As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBTranArchivio As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBTranAzienda = DBAzienda.BeginTransaction()
            ' The archive connection uses Login.DBArchivioString and is opened only after the
            ' company transaction has started.
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBTranArchivio = DBArchivio.BeginTransaction()

            ' The overload that does the work receives both connections and both transactions, and
            ' signals failure by returning False.
            If EliminaNuovaRichiesta(DBAzienda, DBTranAzienda, DBArchivio, DBTranArchivio, Chiave, UsaDitta) = False Then Throw New Exception("Er_Delete")

            DBTranAzienda.Commit()
            ' Clearing the company transaction after its commit keeps the catch block from calling
            ' Rollback on it if the archive commit that follows throws.
            DBTranAzienda = Nothing
            DBAzienda.Close()
            DBTranArchivio.Commit()
            DBArchivio.Close()

            Return True
        Catch Err As Exception
            ' Rollback runs in reverse order of opening: archive first, then company. Each
            ' rollback runs only if its transaction was actually started and not yet committed.
            If DBTranArchivio IsNot Nothing Then DBTranArchivio.Rollback()
            If DBTranAzienda IsNot Nothing Then DBTranAzienda.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            ' Closes whichever connections are still open after an exception, archive first,
            ' mirroring the rollback order.
            If DBArchivio.State <> System.Data.ConnectionState.Closed Then DBArchivio.Close()
            If DBAzienda.State <> System.Data.ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#End Region

End Class
