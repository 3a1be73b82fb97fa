' Manages two tables in the same layered way: dt_ordprz_queue, a queue of production-order keys
' (CHIAVE) with NUMINVII, DATAPRESA and INVIATO columns, and dt_prz_impianti_eff, dated efficiency
' ratings per plant. Each operation has an outer overload that opens its own connection from
' Login.DBAziendaString, starts a transaction when it writes, and calls the overload that takes a
' connection and transaction. It then commits or rolls back, and closes the connection in Finally.
' The inner overloads never commit or roll back: they log failures through Utility.LogRecord and
' return a sentinel (Nothing, False or -1), which the outer overload turns back into an exception
' so its Catch rolls back. Queue reads only see rows whose DITTA is null, empty or Login.Azienda
' and whose STATO is null or empty.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniProduzione
    ''7' Reperimento ordini in coda di produzione
    Public Function RecuperaOrdPrzCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer) As FunzioniOrdiniProduzione.OrdPrzInCoda
        ' Reads the queue row for KOrdine. If several rows match, the last one read wins. If none
        ' match, the result is a new, unfilled OrdPrzInCoda rather than Nothing, so Nothing only
        ' means that the query or the mapping failed.
        Try
            Dim Res As New OrdPrzInCoda
            Dim SQLString As String = "SELECT * FROM dt_ordprz_queue " & _
                                    "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') " & _
                                    "AND (STATO IS NULL OR STATO = '') "
            ' The key filter is added after the company and STATO filters, so an order queued
            ' under another DITTA is not found.
            SQLString &= " AND CHIAVE=" & KOrdine
            Dim DBRead As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQLString)
            ' Utility.GetIEnumerator reports a failed query with Nothing; throwing here sends it
            ' to the log with the SQL text attached.
            If DBRead Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQLString)
            While DBRead.MoveNext
                Res = RiempiStrutturaOrdPrzInCoda(DBRead)
            End While
            Return Res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works on its own connection with no transaction. A Nothing from the inner overload is
    ''' rethrown so it is logged here too, and Nothing is returned; an empty Hashtable means there
    ''' are no unsent rows.
    ''' </summary>
    Public Function RecuperaListaOrdiniInCodaNonInviati() As Hashtable
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Contenitore As Hashtable = RecuperaListaOrdiniInCodaNonInviati(DBData, Nothing)
            If Contenitore Is Nothing Then Throw New Exception("er_RecuperaListaOrdiniInCodaNonInviati")
            DBData.Close()
            Return Contenitore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection outside any transaction; the caller keeps the connection
    ''' and must close it.
    ''' </summary>
    Public Function RecuperaListaOrdiniInCodaNonInviati(ByRef DBData As OdbcConnection) As Hashtable
        Try
            Dim Contenitore As Hashtable = RecuperaListaOrdiniInCodaNonInviati(DBData, Nothing)
            Return Contenitore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a Hashtable keyed by each row's CHIAVE value, each mapped to an OrdPrzInCoda, for
    ''' this company's rows with INVIATO = 0.
    ''' </summary>
    Public Function RecuperaListaOrdiniInCodaNonInviati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Hashtable
        Try
            Dim Contenitore As New Hashtable
            Dim SQlstring As String = "SELECT * FROM dt_ordprz_queue " & _
                                      "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "') " & _
                                      "AND (STATO IS NULL OR STATO = '') " & _
                                      "AND INVIATO = 0"
            Dim DBRead As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQlstring)
            If DBRead Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SQlstring)
            While DBRead.MoveNext
                ' Hashtable.Add throws on a duplicate key, so two queue rows with the same CHIAVE
                ' make the whole call return Nothing rather than a partial table.
                Contenitore.Add(DBRead.Current("CHIAVE"), RiempiStrutturaOrdPrzInCoda(DBRead))
            End While
            Return Contenitore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Queues one order in its own transaction; any failure in the insert rolls back and returns
    ''' False.
    ''' </summary>
    Public Function InserisciOrdPrzInCoda(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim RV As Boolean = InserisciOrdPrzInCoda(DBData, DBDataTran, ChiaveOrdine)
            If Not RV Then Throw New Exception("er_InserisciOrdPrzInCoda_" & ChiaveOrdine)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so only a
            ' transaction that was started is rolled back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function InserisciOrdPrzInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try
            ' A new row starts with NUMINVII, DATAPRESA and INVIATO at 0, which makes it appear in
            ' RecuperaListaOrdiniInCodaNonInviati; DATAINS gets today's date as a bare eight-digit
            ' yyyyMMdd number.
            Dim StrSQL As String = "INSERT INTO dt_ordprz_queue(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,NUMINVII,DATAINS,DATAPRESA,INVIATO) VALUES"
            StrSQL &= " (0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '', " & ChiaveOrdine & ", 0, " & Date.Today.ToString("yyyyMMdd") & ", 0, 0);"
            ' ODBC binds ? placeholders by position, not by name, so the three parameters must be
            ' added in the column order PWUTENTE, PWPROGRAMMA, DITTA. The If operator turns a
            ' Nothing login value into an empty string.
            Dim DBCommand As OdbcCommand = New OdbcCommand(StrSQL, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DBCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim NumRighe As Integer = DBCommand.ExecuteNonQuery()
            ' Zero affected rows counts as failure, so the outer overload rolls back.
            If NumRighe <= 0 Then Throw New Exception("er_InserisciOrdPrzInCoda_" & ChiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the update in one transaction, which is rolled back unless exactly one row changes.
    ''' </summary>
    Public Function ModificaOrdPrzInCoda(ByVal ChiaveOrdine As Integer, ByVal NumInvii As Integer, ByVal DataPresa As Integer, ByVal Inviato As Boolean) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim RV As Boolean = ModificaOrdPrzInCoda(DBData, DBDataTran, ChiaveOrdine, NumInvii, DataPresa, Inviato)
            If Not RV Then Throw New Exception("er_ModificaOrdPrzInCoda_" & ChiaveOrdine)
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
    ''' Overwrites NUMINVII, DATAPRESA and INVIATO of the row keyed ChiaveOrdine and stamps the
    ''' audit columns; unlike the reads, the WHERE clause has no DITTA or STATO filter. When this is
    ''' called inside a caller's transaction and returns False, the UPDATE may already have run, so
    ''' the caller must roll back.
    ''' </summary>
    Public Function ModificaOrdPrzInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal NumInvii As Integer, ByVal DataPresa As Integer, ByVal Inviato As Boolean) As Boolean
        Try
            Dim StrSQL As String = "UPDATE dt_ordprz_queue SET"
            StrSQL &= " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            StrSQL &= " NUMINVII = " & NumInvii & ","
            StrSQL &= " DATAPRESA = " & DataPresa & ","
            ' Utility.Convert_BooleanToInt turns the flag into the number stored in INVIATO; the
            ' unsent-list query selects rows where that number is 0.
            StrSQL &= " INVIATO = " & Utility.Convert_BooleanToInt(Inviato)
            StrSQL &= " WHERE CHIAVE = " & ChiaveOrdine
            ' Placeholders are positional: the two parameters below must keep the order PWUTENTE,
            ' PWPROGRAMMA used in the SET list.
            Dim DBCommand As OdbcCommand = New OdbcCommand(StrSQL, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim NumRighe As Integer = DBCommand.ExecuteNonQuery()
            ' Zero rows (an unknown key) and more than one row (a repeated key) are both failures.
            If NumRighe <> 1 Then Throw New Exception("er_ModificaOrdPrzInCoda_" & ChiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes an order from the queue in its own transaction, rolling back if the delete reports
    ''' an error.
    ''' </summary>
    Public Function EliminaOrdinePrzDaCodaInvio(ByVal KOrdine As Integer) As Boolean
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim RV As Boolean = EliminaOrdinePrzDaCodaInvio(DBData, DBDataTran, KOrdine)
            If Not RV Then Throw New Exception("er_EliminaOrdinePrzDaCodaInvio_" & KOrdine)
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
    ''' Deletes every queue row with key KOrdine, whatever its DITTA. Only a negative result from
    ''' Utility.DeleteRecord counts as failure, so deleting an order that is not queued still
    ''' returns True, unlike EliminaEffImpianto, which requires exactly one row.
    ''' </summary>
    Public Function EliminaOrdinePrzDaCodaInvio(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KOrdine As Integer) As Boolean
        Try
            Dim WhereStrComm As New System.Collections.Specialized.StringCollection
            WhereStrComm.Add("CHIAVE=" & KOrdine)
            Dim RetValue As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_ordprz_queue", WhereStrComm, True)
            If RetValue < 0 Then Throw New Exception("er_DeleteRecord_dt_ordprz_queue_ChiaveOrdine_" & KOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#Region "Gestione efficienza impianti"

    ''' <summary>
    ''' Copies the current reader row into an EffImpianto, with VALIDITADA going to DataDa. A
    ''' conversion error, such as a null column, is logged and gives Nothing instead of an
    ''' exception.
    ''' </summary>
    Private Function RiempiStrutturaEffImpianto(ByRef DBRead As System.Data.IDataReader) As EffImpianto
        Try
            Dim EffImpianto As New EffImpianto
            EffImpianto.Chiave = DBRead("CHIAVE")
            EffImpianto.Impianto = DBRead("IMPIANTO")
            EffImpianto.DataDa = DBRead("VALIDITADA")
            EffImpianto.Efficienza = DBRead("EFFICIENZA")
            Return EffImpianto
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'efficienza di un impianto in una data particolare
    ''' </summary>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="Data">Data da considerare</param>
    ''' <returns>Efficienza valida alla data passata come parametro</returns>
    Public Function RecuperaEffImpianto(ByVal Impianto As String, ByVal Data As Date) As Decimal
        ' Opens a connection without a transaction. The result is 0 both when no rating applies
        ' and when the lookup fails, so callers cannot tell the two apart.
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Efficienza As Decimal = RecuperaEffImpianto(DBData, Nothing, Impianto, Data)
            DBData.Close()
            Return Efficienza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'efficienza di un impianto in una data particolare
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="Data">Data da considerare</param>
    ''' <returns>Efficienza valida alla data passata come parametro</returns>
    Public Function RecuperaEffImpianto(ByRef DBdata As OdbcConnection, ByVal Impianto As String, ByVal Data As Date) As Decimal
        ' Reuses the caller's connection with no transaction.
        Try
            Return RecuperaEffImpianto(DBdata, Nothing, Impianto, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'efficienza di un impianto in una data particolare
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="Data">Data da considerare</param>
    ''' <returns>Efficienza valida alla data passata come parametro</returns>
    Public Function RecuperaEffImpianto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Impianto As String, ByVal Data As Date) As Decimal
        Try
            ' Starts at 0, so an empty result returns 0.
            Dim Efficienza As Decimal = 0

            ' Ratings are looked up by plant only, with no DITTA filter.
            Dim StrSql As String = "SELECT * FROM dt_prz_impianti_eff WHERE IMPIANTO = '" & Utility.ValidateString(Impianto) & "'"
            ' The comparison includes Data, so a rating that starts on Data itself is applied. An
            ' invalid Data adds no date filter and returns the most
            ' recent rating.
            If Data.IsValidDate Then StrSql &= " AND VALIDITADA <= " & Data.ToIntStr
            ' The descending start order puts first the newest rating that passed the date filter.
            StrSql &= " ORDER BY VALIDITADA DESC "
            ' The query is limited to the first row, which with the descending order is the rating
            ' in force on Data.
            StrSql &= Utility.SQL_Paginate(0, 1)

            ' The adapter loads the result into a DataTable, which is then read in memory.
            Dim DBCommand As OdbcCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            Dim DBDatAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DTable As DataTable = New DataTable
            DBDatAdapter.Fill(DTable)
            Dim DBRead As System.Data.DataTableReader = DTable.CreateDataReader
            ' With the single-row limit, the loop assigns at most once; with no row, Efficienza
            ' keeps its 0.
            While DBRead.Read
                Efficienza = DBRead("EFFICIENZA")
            End While
            DBRead.Close()

            ' Zero means no rating starts on or before Data. A failure also gives zero, because Nothing
            ' converts to 0 for Decimal.
            Return Efficienza
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista delle efficienze associate ad un impianto tra due date
    ''' </summary>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="DataDa">Data da, elimino tutte le efficienze fino alla data DataDa esclusa</param>
    ''' <param name="DataA">Data a, elimino tutte le efficienze dalla data DataA inclusa</param>
    ''' <returns>Lista dei record che soddisfano</returns>
    Public Function RecuperaEffImpiantoTraDate(ByVal Impianto As String, ByVal DataDa As Date, ByVal DataA As Date) As List(Of EffImpianto)
        ' Works on its own connection with no transaction. Nothing signals failure; an empty list
        ' means no rating overlaps the range.
        Dim DBData As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListaEff As List(Of EffImpianto) = RecuperaEffImpiantoTraDate(DBData, Nothing, Impianto, DataDa, DataA)
            DBData.Close()
            Return ListaEff
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista delle efficienze associate ad un impianto tra due date
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="DataDa">Data da, elimino tutte le efficienze fino alla data DataDa esclusa</param>
    ''' <param name="DataA">Data a, elimino tutte le efficienze dalla data DataA inclusa</param>
    ''' <returns>Lista dei record che soddisfano</returns>
    Public Function RecuperaEffImpiantoTraDate(ByRef DBdata As OdbcConnection, ByVal Impianto As String, ByVal DataDa As Date, ByVal DataA As Date) As List(Of EffImpianto)
        ' Uses the caller's connection without a transaction.
        Try
            Return RecuperaEffImpiantoTraDate(DBdata, Nothing, Impianto, DataDa, DataA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista delle efficienze associate ad un impianto tra due date
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="DataDa">Data da, elimino tutte le efficienze fino alla data DataDa esclusa</param>
    ''' <param name="DataA">Data a, elimino tutte le efficienze dalla data DataA inclusa</param>
    ''' <returns>Lista dei record che soddisfano</returns>
    Public Function RecuperaEffImpiantoTraDate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Impianto As String, ByVal DataDa As Date, ByVal DataA As Date) As List(Of EffImpianto)
        ' Returns, in ascending start order, each rating of the plant whose validity overlaps the
        ' span from DataDa to DataA. The inner query keeps ratings that start on or before DataA
        ' and uses LEAD to attach the next rating's start as PROSSIMA. The outer filter then drops
        ' ratings that were replaced before DataDa. Unlike RecuperaEffImpianto, neither date is
        ' checked with IsValidDate.
        Try
            Dim ListaEfficienze As New List(Of EffImpianto)
            ' Take start values 10, 20, 30 and 40 with DataDa 25 and DataA 35. The inner query
            ' keeps 10, 20 and 30, and because 40 is filtered out first, LEAD gives 20, 30 and
            ' NULL. The outer filter drops 10 (20 < 25) and keeps 20 and 30, the ratings in force
            ' from 25 to 35. A rating whose successor starts exactly on DataDa is kept, because
            ' the test is >=.
            Dim StrSql As String = "SELECT * FROM ( " & _
                                   "SELECT CHIAVE,IMPIANTO,EFFICIENZA,VALIDITADA,LEAD(VALIDITADA) OVER (ORDER BY VALIDITADA ASC) AS PROSSIMA " & _
                                   " FROM dt_prz_impianti_eff WHERE IMPIANTO = '" & Utility.ValidateString(Impianto) & "' AND VALIDITADA <= " & DataA.ToIntStr & " " & _
                                   ") T WHERE (PROSSIMA IS NULL OR PROSSIMA >= " & DataDa.ToIntStr & ") ORDER BY VALIDITADA ASC"

            Dim DBCommand As OdbcCommand = New OdbcCommand(StrSql, DBdata, DBdataTran)
            Dim DBDatAdapter As OdbcDataAdapter = New OdbcDataAdapter(DBCommand)
            Dim DTable As DataTable = New DataTable
            DBDatAdapter.Fill(DTable)
            Dim DBRead As System.Data.DataTableReader = DTable.CreateDataReader
            While DBRead.Read
                ' A row that RiempiStrutturaEffImpianto cannot map is added as Nothing rather than
                ' skipped.
                ListaEfficienze.Add(RiempiStrutturaEffImpianto(DBRead))
            End While
            DBRead.Close()

            Return ListaEfficienze
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova voce nella tabella dell'efficienza degli impianti
    ''' </summary>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="DataDa">Data di validita di questa efficienza</param>
    ''' <param name="Efficienza">Efficienza relativa all'impianto nella data specificata in DataDa</param>
    Public Function InserisciEffImpianto(ByVal Impianto As String, ByVal DataDa As Integer, ByVal Efficienza As Decimal) As Integer
        ' Inserts in its own transaction and returns the new key, or -1 after rolling back.
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            Dim Chiave As Integer = -1
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Chiave = InserisciEffImpianto(DBData, DBDataTran, Impianto, DataDa, Efficienza)
            ' The inner overload returns -1 on failure and keys start at 1, so a key of 0 or less
            ' means the insert did not happen.
            If Chiave <= 0 Then Throw New Exception("er_InserisciEffImpianto")
            DBDataTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una nuova voce nella tabella dell'efficienza degli impianti
    ''' </summary>
    ''' <param name="DBData">Connessione</param>
    ''' <param name="DBDataTran">Transazione</param>
    ''' <param name="Impianto">Chiave dell'impianto</param>
    ''' <param name="DataDa">Data di validita di questa efficienza</param>
    ''' <param name="Efficienza">Efficienza relativa all'impianto nella data specificata in DataDa</param>
    Public Function InserisciEffImpianto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Impianto As String, ByVal DataDa As Integer, ByVal Efficienza As Decimal) As Integer
        ' Picks the key itself, as one more than the largest CHIAVE in the whole table across
        ' every DITTA, then inserts the row with that key and returns it; -1 means failure.
        Try
            Dim Chiave As Integer = 1
            'Recupero max chiave
            Dim StrSQL As String = "SELECT COALESCE(MAX(CHIAVE), 0) + 1 FROM dt_prz_impianti_eff"
            Dim DBCommand As New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' ExecuteScalar returns Object; the assignment converts it to Integer implicitly and
            ' replaces the initial 1.
            Chiave = DBCommand.ExecuteScalar()

            StrSQL = "INSERT INTO dt_prz_impianti_eff (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,IMPIANTO,VALIDITADA,EFFICIENZA)"
            StrSQL &= " VALUES (0,'','',CURRENT_TIMESTAMP,?,?,?,''," & Chiave & ","
            StrSQL &= "'" & Utility.ValidateString(Impianto) & "'," & DataDa
            ' Efficienza is rounded to 6 decimals, and a comma decimal separator from the current
            ' culture is turned into a dot for the SQL literal. For example, 0.8512345678 becomes
            ' 0.851235, is written as 0,851235 under an Italian culture and is sent as 0.851235.
            StrSQL &= "," & Math.Round(Efficienza, 6).ToString.Replace(",", ".") & ");"

            ' The same positional binding applies: PWUTENTE, PWPROGRAMMA and DITTA must stay in
            ' this order.
            DBCommand = New OdbcCommand(StrSQL, DBData, DBDataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DBCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim NumRighe As Integer = DBCommand.ExecuteNonQuery()
            If NumRighe <> 1 Then Throw New Exception("er_INSERT dt_prz_impianti_eff")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Elimina una voce specifica dalla tabella dell'efficienza degli impianti
    ''' </summary>
    ''' <param name="Chiave">Chiave della voce da eliminare</param>
    Public Function EliminaEffImpianto(ByVal Chiave As Integer) As Boolean
        ' Deletes one rating in its own transaction, rolling back unless exactly one row is
        ' removed.
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaEffImpianto(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaEffImpianto_" & Chiave)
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
    ''' Elimina una voce specifica dalla tabella dell'efficienza degli impianti
    ''' </summary>
    ''' <param name="DBData">Connessione</param>
    ''' <param name="DBDataTran">Transazione</param>
    ''' <param name="Chiave">Chiave della voce da eliminare</param>
    Public Function EliminaEffImpianto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        ' Limits the delete to the given key among this company's rows (DITTA null, empty or
        ' Login.Azienda). A key that exists only under another company deletes nothing and returns
        ' False, as would a delete that removes more than one row.
        Try
            Dim StrCommWhere As New System.Collections.Specialized.StringCollection
            StrCommWhere.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Replace(Login.Azienda, "'", "''") & "')")
            StrCommWhere.Add("CHIAVE = " & Chiave)
            Dim NumRighe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_prz_impianti_eff", StrCommWhere, True)
            If NumRighe <> 1 Then Throw New Exception("er_EliminaEffImpianto_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
