' Reads, adds, edits and deletes the technical specifications of production-cycle phases in
' dt_prz_cicli_spec, and edits or deletes phase notes in dt_prz_cicli_note through
' FunzioniCommenti. Most operations come in pairs: a parameterless-connection overload opens a
' connection from Login.DBAziendaString, begins a transaction for writes, calls the overload that
' takes DBdata/DBdataTran, then commits or rolls back and closes. The inner overloads never open,
' commit or close anything, so several of them can be chained by a caller inside one transaction.
' Every method logs exceptions through Utility.LogRecord and signals failure by return value
' (False, -1 or Nothing) instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCicliProduzione

#Region "Note Fase Ciclo Produzione"
    ''' <summary>
    ''' Own-transaction wrapper: the note update is committed only if the inner overload reports
    ''' success; any failure rolls back and returns False.
    ''' </summary>
    Public Function ModificaNotaFaseCiclo(ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' Converting a False result into an exception routes it through the same Catch that
            ' rolls back, so a partial write is never committed.
            If ModificaNotaFaseCiclo(DBdata, DBdataTran, ChiaveNota, Nota) = False Then Throw New Exception("er_ModificaNotaFaseCiclo")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran stays Nothing when the connection fails to open, so the rollback is
            ' skipped in that case.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Runs whether or not the Try succeeded; after the explicit Close on the success path
            ' the state is already Closed and nothing more happens.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner overload for callers that already hold an open connection and transaction; it neither
    ''' commits nor closes them.
    ''' </summary>
    Public Function ModificaNotaFaseCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String) As Boolean

        Try

            Dim ObjCommenti As New FunzioniCommenti(Login)
            ' The note row is located in dt_prz_cicli_note by ChiaveNota and its text replaced;
            ' the meaning of the Nothing, False and True arguments is defined by
            ' FunzioniCommenti.ModificaCommento.
            If ObjCommenti.ModificaCommento(DBdata, DBdataTran, "dt_prz_cicli_note", ChiaveNota, Nota, Nothing, False, True) = False Then Throw New Exception("erModificaNotaFaseCiclo")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one phase note in its own transaction, following the same open, call, commit or
    ''' rollback pattern as ModificaNotaFaseCiclo.
    ''' </summary>
    Public Function EliminaNotaFaseCiclo(ByVal ChiaveNota As Integer) As Boolean

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner call runs on this method's transaction, so the delete only becomes
            ' permanent at the Commit below.
            If EliminaNotaFaseCiclo(DBdata, DBdataTran, ChiaveNota) = False Then Throw New Exception("er_EliminaNotaFaseCiclo")

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' Here the rollback happens before logging, the reverse of the order in
            ' ModificaNotaFaseCiclo; either way the connection is closed in Finally.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner delete overload; uses the caller's connection and transaction and leaves both open.
    ''' </summary>
    Public Function EliminaNotaFaseCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean

        Try

            'Elimino commento
            Dim ObjCommenti As New FunzioniCommenti(Login)
            Dim Filtri As New Specialized.StringCollection
            ' The filter is built as a literal condition, e.g. ChiaveNota 7 gives "CHIAVE=7";
            ' because ChiaveNota is an Integer only digits and a sign can reach the text.
            Filtri.Add("CHIAVE=" & ChiaveNota)
            ' EliminaCommento is given the table name and the filter collection and decides the
            ' actual DELETE statement.
            If ObjCommenti.EliminaCommento(DBdata, DBdataTran, "dt_prz_cicli_note", Filtri) = False Then Throw New Exception("er_EliminaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gestione Specifiche Cicli di Produzione"
    'Funzione di trasposizione dei dati da datareader a struttura 
    'specifiche tecniche fasi
    Private Function RiempiStrutturaSpecificaCicloProduzione(ByVal RigheDati As IEnumerator) As SpecificaCicloProduzione

        Try
            ' Maps the current row of an enumerated DataTable (RigheDati must already be
            ' positioned by MoveNext) into a new SpecificaCicloProduzione; any failing column read
            ' or conversion logs and returns Nothing, which the list reader below would then add
            ' as an element.
            Dim ObjSpecificaFase As New SpecificaCicloProduzione

            'Trasformo i dati letti
            With ObjSpecificaFase
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveFase = RigheDati.Current("CHIAVEFASE")
                .CodiceSpecifica = RigheDati.Current("CODICESPECIFICA")
                .Formula = RigheDati.Current("FORMULA")
                .Valore = RigheDati.Current("VALORE")
                .Sequenza = RigheDati.Current("SEQUENZA")
                .Master = RigheDati.Current("MASTER")
            End With

            Return ObjSpecificaFase
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction, since reading needs none, and delegates;
    ''' returns Nothing on error or when no row matches.
    ''' </summary>
    Public Function RecuperaSpecifica(ByVal Chiave As Integer) As SpecificaCicloProduzione

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' The Return inside Try still runs the Finally, so the connection is closed after the
            ' result is produced.
            Return RecuperaSpecifica(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for an already open connection used without a transaction.
    ''' </summary>
    Public Function RecuperaSpecifica(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As SpecificaCicloProduzione

        Try
            Return RecuperaSpecifica(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Core single-row reader: selects by CHIAVE among rows whose DITTA is empty, null or equal to
    ''' the logged company and whose STATO is null or empty, so a row with any STATO value is
    ''' treated as absent.
    ''' </summary>
    Public Function RecuperaSpecifica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As SpecificaCicloProduzione

        Try
            Dim ObjSpecificaTecFase As SpecificaCicloProduzione = Nothing

            'Preparo lettura
            Dim Sql As String = "SELECT * FROM dt_prz_cicli_spec WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Two "?" placeholders now exist: DITTA first, CHIAVE second; ODBC binds parameters by
            ' position, so the AddWithValue calls below must keep this order.
            Sql = Sql & " AND CHIAVE=?"
            Dim Command As OdbcCommand = Nothing

            'Creo un DataTran solo se ho una transazione in atto (x le insert)
            If DBdataTran Is Nothing Then Command = New OdbcCommand(Sql, DBdata) Else Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns a Nothing company into an empty string so a value is always bound
            ' for the parameter.
            Command.Parameters.AddWithValue("?", Login.Azienda & "")
            Command.Parameters.AddWithValue("?", Chiave.ToString())
            Dim Adattatore As New OdbcDataAdapter(Command)
            Dim DtBf As New DataTable
            Adattatore.Fill(DtBf)

            Dim RigheDati As IEnumerator = DtBf.Rows.GetEnumerator()
            ' The loop keeps overwriting the result, so if several rows shared a CHIAVE the last
            ' one returned would win; with no rows the result stays Nothing.
            While (RigheDati.MoveNext())

                ObjSpecificaTecFase = RiempiStrutturaSpecificaCicloProduzione(RigheDati)
            End While

            Return ObjSpecificaTecFase

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Own-connection wrapper returning every specification of a phase; Nothing on error, an empty
    ''' list when the phase has none.
    ''' </summary>
    Public Function RecuperaSpecificheDaFase(ByVal ChiaveFase As Integer) As List(Of SpecificaCicloProduzione)

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaSpecificheDaFase(DBdata, Nothing, ChiaveFase)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaSpecificheDaFase(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As List(Of SpecificaCicloProduzione)

        Try
            Return RecuperaSpecificheDaFase(DBdata, Nothing, ChiaveFase)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Core list reader: same company and STATO filter as RecuperaSpecifica but on CHIAVEFASE,
    ''' returning the specifications in SEQUENZA order.
    ''' </summary>
    Public Function RecuperaSpecificheDaFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As List(Of SpecificaCicloProduzione)

        Try
            Dim ListaSpecifiche As New List(Of SpecificaCicloProduzione)

            'Preparo lettura
            Dim Sql As String = "SELECT * FROM dt_prz_cicli_spec WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' ORDER BY SEQUENZA makes the list order follow the user-defined sequence, not
            ' insertion order or key order.
            Sql = Sql & " AND CHIAVEFASE=? ORDER BY SEQUENZA"
            Dim Command As OdbcCommand = Nothing

            'Creo un DataTran solo se ho una transazione in atto (x le insert)
            If DBdataTran Is Nothing Then Command = New OdbcCommand(Sql, DBdata) Else Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Bound second, matching the CHIAVEFASE placeholder after the DITTA one.
            Command.Parameters.AddWithValue("?", ChiaveFase.ToString())
            Dim Adattatore As New OdbcDataAdapter(Command)
            Dim DtBf As New DataTable
            Adattatore.Fill(DtBf)

            'Ciclo per leggere tutte le specifiche
            Dim RigheDati As IEnumerator = DtBf.Rows.GetEnumerator()
            ' Every row becomes one list element in the order the query returned them.
            While (RigheDati.MoveNext())

                Dim Specifica As SpecificaCicloProduzione = RiempiStrutturaSpecificaCicloProduzione(RigheDati)
                ListaSpecifiche.Add(Specifica)
            End While

            Return ListaSpecifiche

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to RecuperaSpecificheDaCodiceFaseFamiglia, the
    ''' overload with a transaction parameter, passing Nothing for it.
    ''' </summary>
    Public Function RecuperaSpecificheDaCodiceFaseFamigliaCodiceSpecimiglia(ByVal CodiceFase As String, ByVal CodiceSpecifica As String, ByVal Famiglia As String) As SpecificaCicloProduzione

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaSpecificheDaCodiceFaseFamiglia(DBdata, Nothing, CodiceFase, CodiceSpecifica, Famiglia)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaSpecificheDaCodiceFaseFamiglia(ByRef DBdata As OdbcConnection, ByVal CodiceFase As String, ByVal CodiceSpecifica As String, ByVal Famiglia As String) As SpecificaCicloProduzione

        Try
            Return RecuperaSpecificheDaCodiceFaseFamiglia(DBdata, Nothing, CodiceFase, CodiceSpecifica, Famiglia)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up a single specification by phase code, specification code and family through the
    ''' view vl_prz_cicli_spec rather than the base table, since the filters include FASEPRODUZIONE
    ''' and FAMIGLIA.
    ''' </summary>
    Public Function RecuperaSpecificheDaCodiceFaseFamiglia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceFase As String, ByVal CodiceSpecifica As String, ByVal Famiglia As String) As SpecificaCicloProduzione

        Try
            Dim ListaSpecifiche As SpecificaCicloProduzione = Nothing

            'Preparo lettura
            Dim Sql As String = "SELECT * FROM vl_prz_cicli_spec WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' Placeholders end up in the order DITTA, FASEPRODUZIONE, CODICESPECIFICA, FAMIGLIA,
            ' which the four AddWithValue calls follow exactly.
            Sql = Sql & " AND FASEPRODUZIONE=?"
            Sql = Sql & " AND CODICESPECIFICA=?"
            Sql = Sql & " AND FAMIGLIA=?"

            Dim Command As OdbcCommand = Nothing

            'Creo un DataTran solo se ho una transazione in atto (x le insert)
            If DBdataTran Is Nothing Then Command = New OdbcCommand(Sql, DBdata) Else Command = New OdbcCommand(Sql, DBdata, DBdataTran)
            Command.Parameters.AddWithValue("?", Login.Azienda & "")
            Command.Parameters.AddWithValue("?", CodiceFase & "")
            Command.Parameters.AddWithValue("?", CodiceSpecifica & "")
            Command.Parameters.AddWithValue("?", Famiglia & "")
            Dim Adattatore As New OdbcDataAdapter(Command)
            Dim DtBf As New DataTable
            Adattatore.Fill(DtBf)

            Dim RigheDati As IEnumerator = DtBf.Rows.GetEnumerator()
            ' As in RecuperaSpecifica, only the last matching row is returned, despite the
            ' variable name ListaSpecifiche.
            While (RigheDati.MoveNext())

                ListaSpecifiche = RiempiStrutturaSpecificaCicloProduzione(RigheDati)
            End While

            Return ListaSpecifiche

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a specification in its own transaction and returns the new key.
    ''' </summary>
    Public Function AggiungiSpecificaCiclo(ByVal ChiaveFase As String, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String, ByVal Sequenza As Integer, ByVal Master As Boolean) As Integer

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'inserisco Specifica
            Dim Chiave As Integer = AggiungiSpecificaCiclo(DBdata, DBdataTran, ChiaveFase, CodiceSpecifica, Formula, Valore, Sequenza, Master)
            ' The inner overload returns -1 on failure; any key of 0 or less is treated as an
            ' error and rolled back.
            If Chiave <= 0 Then Throw New Exception("er_AggiungiSpecificaCiclo")

            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' False is converted to the Integer return type as 0, so a caller of this overload
            ' sees 0 on failure, whereas the inner overload reports -1.
            Return False
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner insert: computes the next key, then inserts one row, both on the caller's transaction
    ''' so the key read and the insert are committed or rolled back together.
    ''' </summary>
    Public Function AggiungiSpecificaCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As String, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String, ByVal Sequenza As Integer, ByVal Master As Boolean) As Integer

        Try

            'recupero chiave
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_prz_cicli_spec"
            ' This command requires a non-null DBdataTran to be meaningful inside a transaction;
            ' the outer overload always supplies one.
            Dim CmdSql As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Appending "" turns the scalar into text; e.g. a current maximum of 41 gives "41",
            ' and the next line makes the new key 42.
            Dim ProssimoId As String = CmdSql.ExecuteScalar & ""

            'Se è il primo utilizzo della tabella ho a risultato "", quindi parto da 1
            Dim Chiave As Integer = 1
            If ProssimoId <> "" Then Chiave = Integer.Parse(ProssimoId) + 1

            'Creo specifica
            Sql = "INSERT INTO dt_prz_cicli_spec(INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql = Sql & "CHIAVE,CHIAVEFASE,CODICESPECIFICA,FORMULA,VALORE,SEQUENZA,MASTER)"
            ' INUSE is written as 0, USERINUSE, PRGINUSE, PWPROGRAMMA and STATO as empty strings,
            ' and the computed Chiave is inlined as a literal; PWUTENTE and DITTA are the first
            ' two positional parameters.
            Sql = Sql & " VALUES(0,'','',?,'',?,''," & Chiave & ","
            ' CInt converts the text key, e.g. "12" becomes 12; non-numeric text throws and the
            ' method returns -1.
            Sql = Sql & CInt(ChiaveFase) & ","
            Sql = Sql & "?,"
            Sql = Sql & "?,"
            Sql = Sql & "?,"
            Sql = Sql & Sequenza & ","
            ' Master is stored as the integer produced by Utility.Convert_BooleanToInt rather than
            ' as a bound boolean parameter.
            Sql = Sql & Utility.Convert_BooleanToInt(Master)
            Sql = Sql & ")"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("?", Login.Utente & "")
            CmdSql.Parameters.AddWithValue("?", Login.Azienda & "")
            CmdSql.Parameters.AddWithValue("?", CodiceSpecifica & "")
            CmdSql.Parameters.AddWithValue("?", Formula & "")
            CmdSql.Parameters.AddWithValue("?", Valore & "")
            ' Exactly one inserted row counts as success; any other count aborts with -1 so the
            ' outer overload rolls back.
            If CmdSql.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiungiSpecificaCiclo")

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing specification in its own transaction; the error text includes the key
    ''' for the log.
    ''' </summary>
    Public Function ModificaSpecificaCiclo(ByVal Chiave As Integer, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String, ByVal Sequenza As Integer, ByVal Master As Boolean) As Boolean

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The key-bearing exception message is only logged, since the Catch returns False.
            If ModificaSpecificaCiclo(DBdata, DBdataTran, Chiave, CodiceSpecifica, Formula, Valore, Sequenza, Master) = False Then Throw New Exception("er_ModificaSpecificaCiclo_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner update: checks that the row exists and is visible under the company and STATO filter
    ''' before updating it.
    ''' </summary>
    Public Function ModificaSpecificaCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceSpecifica As String, ByVal Formula As String, ByVal Valore As String, ByVal Sequenza As Integer, ByVal Master As Boolean) As Boolean

        Try
            ' When no row matches, RecuperaSpecifica returns Nothing and reading .Chiave on it
            ' throws, which the Catch turns into False just like a non-positive key.
            If RecuperaSpecifica(DBdata, DBdataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_RecuperaSpecifica_" & Chiave)

            Dim Sql As String = "UPDATE dt_prz_cicli_spec SET "
            Sql = Sql & " CODICESPECIFICA =?,"
            Sql = Sql & " FORMULA = ?,"
            Sql = Sql & " VALORE = ?,"
            ' Sequenza, Master and Chiave are inlined as numbers, while the three text fields are
            ' bound parameters in the order CODICESPECIFICA, FORMULA, VALORE.
            Sql = Sql & " SEQUENZA = " & Sequenza & ","
            Sql = Sql & " MASTER=" & Utility.Convert_BooleanToInt(Master)
            Sql = Sql & " WHERE CHIAVE=" & Chiave
            Dim CmdSql As New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("?", CodiceSpecifica & "")
            CmdSql.Parameters.AddWithValue("?", Formula & "")
            CmdSql.Parameters.AddWithValue("?", Valore & "")
            ' The UPDATE is filtered only by CHIAVE, so the company and STATO check rests on the
            ' existence test above; exactly one affected row is required.
            If CmdSql.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaFase_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a specification in its own transaction; the key arrives as text and is converted by
    ''' the inner overload.
    ''' </summary>
    Public Function EliminaSpecificaCiclo(ByVal Chiave As String) As Boolean

        'Istruzioni per connettersi al db
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If EliminaSpecificaCiclo(DBdata, DBdataTran, Chiave) = False Then Throw New Exception("er_EliminaSpecificaCiclo_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            'Chiudo connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inner delete: verifies the row is visible, then removes it through Utility.DeleteRecord on
    ''' the caller's transaction.
    ''' </summary>
    Public Function EliminaSpecificaCiclo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As Boolean

        Try
            ' CInt on a non-numeric Chiave throws here, and a missing row makes .Chiave fail on
            ' Nothing; both end in False.
            If RecuperaSpecifica(DBdata, DBdataTran, CInt(Chiave)).Chiave <= 0 Then Throw New Exception("er_RecuperaSpecifica_" & Chiave)

            'Elimino riga
            Dim statement As String = "dt_prz_cicli_spec"
            Dim filtriString As New Specialized.StringCollection
            ' The filter is the literal condition "CHIAVE=<n>", with the text key passed through
            ' CInt so only its numeric value is embedded.
            filtriString.Add("CHIAVE=" & CInt(Chiave))
            ' Only a negative result from DeleteRecord is treated as failure, so a result of 0
            ' still returns True.
            If Utility.DeleteRecord(DBdata, DBdataTran, statement, filtriString, True) < 0 Then Throw New Exception("er_EliminaSpecificaCiclo_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'Funzione per il calcolo del valore della specifica ereditata dall'articolo
    'N.B.) Prima deve essere stato caricato ObjFaseCiclo.Chiave
    'Ritorna La stringa contenente il valore della specifica
    Public Function CalcolaValoreSpecificaEreditata(ByVal ObjFase As FaseCicloProduzione, ByVal ObjAnagraficaSpecifica As FunzioniAnagrafiche.SpecificaTecnica, ByVal CodiceProdotto As String, ByRef Valore As String) As Boolean
        ' Computes, through Valore (ByRef), the value a phase specification inherits from the
        ' product's technical specification; no transaction is opened because only reads are
        ' involved.
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' A Nothing transaction is passed on, so the inner overload runs its commands without
            ' one.
            Dim DBdataTran As OdbcTransaction = Nothing
            ' On failure the logged message carries the specification code from
            ' ObjAnagraficaSpecifica; Valore may already have been changed by the inner call.
            If CalcolaValoreSpecificaEreditata(DBdata, DBdataTran, ObjFase, ObjAnagraficaSpecifica, CodiceProdotto, Valore) = False Then Throw New Exception("er_CalcolaValoreSpecificaEreditata_" & ObjAnagraficaSpecifica.Codice)

            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for callers with an open connection and no transaction; it forwards Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function CalcolaValoreSpecificaEreditata(ByRef DBdata As OdbcConnection, ByVal ObjFase As FaseCicloProduzione, ByVal ObjAnagraficaSpecifica As FunzioniAnagrafiche.SpecificaTecnica, ByVal CodiceProdotto As String, ByRef Valore As String) As Boolean
        Try
            ' Valore is ByRef here and in the target call, so the computed value flows back to
            ' this method's caller.
            Return CalcolaValoreSpecificaEreditata(DBdata, Nothing, ObjFase, ObjAnagraficaSpecifica, CodiceProdotto, Valore)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

End Class
