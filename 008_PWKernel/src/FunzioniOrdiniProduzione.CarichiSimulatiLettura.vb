' Reads and refreshes the simulated daily production load rows in dt_ordprz_simu_gg and stamps the
' simulation header row in dt_ordprz_simu. Each read method comes as a chain of overloads. One
' overload opens its own connection from the login's company connection string, one takes an open
' connection and passes no transaction, and one takes both and does the work, so callers can read
' inside a transaction they already hold. The working readers select load rows by plant and date
' or by program. For each row they query the first and last DATA of the same program, or of the
' same phase when the program key is not positive, and pass the row with those four dates to
' RiempiStrutturaCaricoProduzione. Every method here logs failures through Utility.LogRecord with
' the current user and reports them as False or Nothing instead of rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "Variabili private"

    ''' ---------------------------------------------------
    ''' <summary>
    ''' Aggiorna le tabelle dell'avanzamento produzione di
    ''' una simulazione
    ''' </summary>
    ''' <param name="ChiaveSimul">
    ''' ChiaveSimul in formato Integer:
    ''' Id della simulazione all'interno della tabella dt_Ordprz_simul
    ''' </param>                                    
    ''' <returns>
    ''' True in caso di corretta esecuzione.
    ''' False in caso di errore.
    ''' </returns>
    ''' <remarks>
    ''' Aggiornamento della Tabella dt_ordprz_....
    ''' </remarks>
    ''' ----------------------------------------------------
    Public Function AggiornaSimulazioneAvanzProduzione(ByVal ChiaveSimul As Integer) As Boolean

        ' The connection and transaction are declared outside the Try so that the Catch can roll
        ' back and the Finally can close whatever was actually opened.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            'Apro la connessione al DB locale 
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()

            ' A single transaction spans every per-program update and the header stamp, so either
            ' all of the simulation's progress changes are kept or none are.
            DBDataTran = DBData.BeginTransaction

            ' The inner overload catches its own errors and only returns False, so an exception is
            ' thrown here to reach the Catch below and roll the transaction back.
            If AggiornaSimulazioneAvanzProduzione(DBData, DBDataTran, ChiaveSimul) = False Then
                Throw New Exception("er_AggiornaSimulazioneAvanzProduzione")
            End If

            ' Commit is reached only after every program was updated and the header was stamped,
            ' so a failure in any one of them leaves the database untouched.
            DBDataTran.Commit()

            DBData.Close()

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)

            ' The transaction is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If

            Return False
        Finally

            ' Closes the connection on the error path, where the Close inside the Try was skipped.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function


    ''' ---------------------------------------------------
    ''' <summary>
    ''' Aggiorna le tabelle dell'avanzamento produzione di
    ''' una simulazione
    ''' </summary>
    ''' <param name="ChiaveSimul">
    ''' ChiaveSimul in formato Integer:
    ''' Id della simulazione all'interno della tabella dt_Ordprz_simul
    ''' </param>                                    
    ''' <returns>
    ''' True in caso di corretta esecuzione.
    ''' False in caso di errore.
    ''' </returns>
    ''' <remarks>
    ''' Aggiornamento della Tabella dt_ordprz_....
    ''' </remarks>
    ''' ----------------------------------------------------
    Public Function AggiornaSimulazioneAvanzProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveSimul As Integer) As Boolean

        ' This overload works on the caller's connection and transaction and neither commits nor
        ' rolls back. On error it just logs and returns False, and undoing partial work is left to
        ' the caller, as the one-argument overload does.
        Try

            Dim FunzCal As New FunzioniCalendario(Me.Login)

            Dim SQLString As String
            ' Picks each distinct positive program key that has programmed-order rows ('OP') in
            ' the simulated load table and also has progress records in dt_ordprz_ril starting
            ' after a fixed timestamp. ChiaveSimul plays no part in this selection.
            SQLString = "SELECT distinct CHIAVEPROGRAMMA FROM dt_ordprz_simu_gg WHERE " & _
                        " CHIAVEPROGRAMMA>0 AND TIPORIGA='OP'" & _
                        " AND CHIAVEPROGRAMMA IN"
            SQLString = SQLString & " (SELECT DISTINCT CHIAVEPROGRAMMA FROM dt_ordprz_ril WHERE DATAORAINIZIO>'2014-09-01 00:00:00')"

            Dim DBRecordset As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim DBAdapter As New OdbcDataAdapter(DBRecordset)
            Dim DBTable As New DataTable

            DBAdapter.Fill(DBTable)

            ' Programs are processed one by one on the same transaction. The first failure stops
            ' the loop, so later programs are not touched.
            For Each DBRow As DataRow In DBTable.Rows

                ' The exception message carries the failing program key, so a log entry such as
                ' "er_AggiornaAvanzProdCarichiProdSimulati_42" shows which program stopped the
                ' run.
                If Not AggiornaAvanzProdCarichiProdSimulati(DBdata, DBdataTran, DBRow.Item("CHIAVEPROGRAMMA")) Then
                    Throw New Exception("er_AggiornaAvanzProdCarichiProdSimulati_" & DBRow.Item("CHIAVEPROGRAMMA"))
                End If

            Next

            'aggiorno i dati dela tabella dt_ordprz_simu con l'utente dell'elaborazione
            SQLString = "UPDATE dt_ordprz_simu"
            ' PWDATA comes from the database clock, while DATAORAAGGPRODUZ below is a literal
            ' built from the application machine's clock, so the two values can differ.
            SQLString = SQLString & " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLString = SQLString & " PWUTENTE=?,"
            SQLString = SQLString & " PWPROGRAMMA=?,"
            ' Formatted with the invariant culture so the date and time separators stay fixed
            ' whatever culture the thread runs under.
            SQLString = SQLString & " DATAORAAGGPRODUZ='" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            SQLString = SQLString & " UTENTEAGGPRODUZ=?"
            ' ChiaveSimul is an Integer and is concatenated directly as a number. A key that
            ' matches no row updates nothing, and that is not treated as an error.
            SQLString = SQLString & " WHERE CHIAVE=" & ChiaveSimul
            DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC parameters are positional, so these three AddWithValue calls must stay in the
            ' same order as the ? markers: user, application, user. A Nothing user or application
            ' is stored as an empty string.
            DBRecordset.Parameters.AddWithValue("?", If(Me.Login.Utente, ""))
            DBRecordset.Parameters.AddWithValue("?", If(Me.Login.ApplicazioneDelTab, ""))
            DBRecordset.Parameters.AddWithValue("?", If(Me.Login.Utente, ""))
            Dim NumRow As Integer = DBRecordset.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, runs the plant and date read without a transaction, and closes the
    ''' connection again. It returns Nothing if opening fails or the inner read fails.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneSimulatoImpianto(ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            ' The working overload catches its own errors and returns Nothing, so this Catch
            ' mainly covers failures in opening the connection.
            RecuperaCaricoProduzioneSimulatoImpianto = Me.RecuperaCaricoProduzioneSimulatoImpianto(DBdata, DBDataTran, Impianto, Data)
            DBdata.Close()


        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaCaricoProduzioneSimulatoImpianto = Nothing
        Finally

            ' Closes the connection when an exception skipped the Close inside the Try.
            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection with no pending transaction. It forwards
    ''' Nothing as the transaction, so commands are created without one.
    ''' </summary>
    Public Function RecuperaCaricoProduzioneSimulatoImpianto(ByRef DBdata As OdbcConnection, ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        Try
            RecuperaCaricoProduzioneSimulatoImpianto = Me.RecuperaCaricoProduzioneSimulatoImpianto(DBdata, Nothing, Impianto, Data)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaCaricoProduzioneSimulatoImpianto = Nothing
        End Try

    End Function
    ''' ---------------------------------------------------
    ''' <summary>
    ''' Ricerca e compila gli oggetti riferiti al carico di produzione dall'impianto e data passata
    ''' </summary>
    ''' <param name="Impianto"></param>
    ''' <param name="Data"></param>
    ''' ----------------------------------------------------
    Public Function RecuperaCaricoProduzioneSimulatoImpianto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Impianto As String, ByVal Data As Integer) As ArrayList
        ' Returns one structure per load row of the given plant on the given day, or Nothing on
        ' any error. An empty result is an empty ArrayList, not Nothing.
        Try

            Dim RefCaricoProduzione As ArrayList

            RefCaricoProduzione = New ArrayList

            Dim SQLString As String
            ' Data is an Integer concatenated as a number, while the plant code is bound as a
            ' parameter, with Nothing sent as an empty string.
            SQLString = "SELECT * FROM dt_ordprz_simu_gg"
            SQLString = SQLString & " WHERE IMPIANTO=?" & _
                           " AND DATA=" & Data
            ' TIPORIGA DESC means that, within the same date, order, phase and program, row types
            ' come in descending code order, for example 'PP' before 'OR' before 'OP' before 'OL'.
            SQLString = SQLString & " ORDER BY DATA,CHIAVEORDINE,CHIAVEFASE,CHIAVEPROGRAMMA,TIPORIGA DESC"

            Dim DBRecordset As OdbcCommand = Nothing

            ' An OdbcCommand on a connection with a pending local transaction must be given that
            ' transaction, so the command is enlisted only when one was passed in. The same choice
            ' is repeated for every command below.
            If DBdataTran Is Nothing Then
                DBRecordset = New OdbcCommand(SQLString, DBdata)
            Else
                DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            DBRecordset.Parameters.AddWithValue("?", If(Impianto, ""))

            Dim DBAdapter As New OdbcDataAdapter(DBRecordset)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)

            ' Each row fills exactly one pair of span dates: the program pair when CHIAVEPROGRAMMA
            ' is positive, otherwise the phase pair. The other pair stays 0.
            For Each DBRow As DataRow In DBTable.Rows
                Dim DataInizioCarico As Integer = 0
                Dim DataFineCarico As Integer = 0
                Dim DataInizioCaricoFase As Integer = 0
                Dim DataFineCaricoFase As Integer = 0


                'se il carico ha chiave programma > 0 
                'devo rileggere la data inizio dell'ordine produzione e la data fine dell'ordine produzione
                If DBRow.Item("CHIAVEPROGRAMMA") > 0 Then

                    ' The span covers every day of the program across the whole table, not only
                    ' this plant or day. For example, rows of a program dated 100, 103 and 108
                    ' give DataInizioCarico 100 and DataFineCarico 108 for each of them.
                    SQLString = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & DBRow.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    ' The current row itself matches this filter, so MIN and MAX return at least
                    ' its own DATA and the CInt conversion receives a value.
                    DataInizioCarico = CInt(DBRecordset.ExecuteScalar)

                    SQLString = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & DBRow.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataFineCarico = CInt(DBRecordset.ExecuteScalar)
                Else
                    ' Rows without a positive program key are grouped by phase instead, and the
                    ' same MIN and MAX lookup gives the first and last day of that phase.
                    SQLString = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & DBRow.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataInizioCaricoFase = CInt(DBRecordset.ExecuteScalar)

                    SQLString = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & DBRow.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataFineCaricoFase = CInt(DBRecordset.ExecuteScalar)
                End If
                ' The row is handed over together with the four dates. Which pair is non-zero
                ' tells whether the span refers to the program or to the phase.
                RefCaricoProduzione.Add(RiempiStrutturaCaricoProduzione(DBRow, DataInizioCarico, DataFineCarico, DataInizioCaricoFase, DataFineCaricoFase))

            Next DBRow


            ' The list keeps the order set by the ORDER BY above.
            Return RefCaricoProduzione

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Any failure, including one in a single per-row lookup, discards the whole list and
            ' returns Nothing.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, reads one program's load rows filtered by row type without a
    ''' transaction, and closes the connection. It returns Nothing if opening or reading fails.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo(ByVal ChiaveProgramma As Integer, ByVal TipoRiga As TipoRigaCaricoProduzione) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo = Me.RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo(DBdata, DBDataTran, ChiaveProgramma, TipoRiga)
            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo = Nothing
        Finally

            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista dei carichi produzione in simulazione filtrando per tipo riga
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="ChiaveProgramma"></param>
    ''' <param name="TipoRiga"></param>
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo(ByRef DBdata As OdbcConnection, ByVal ChiaveProgramma As Integer, ByVal TipoRiga As TipoRigaCaricoProduzione) As ArrayList
        Try
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo = Me.RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo(DBdata, Nothing, ChiaveProgramma, TipoRiga)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo = Nothing
        End Try

    End Function

    ''' ---------------------------------------------------
    ''' <summary>
    ''' Ricerca e compila gli oggetti riferiti al carico di produzione dal programma passato e dal tipo riga
    ''' </summary>
    ''' <param name="ChiaveProgramma"></param>
    ''' <param name="TipoRiga"></param>
    ''' ----------------------------------------------------
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgrammaTipo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer, ByVal TipoRiga As TipoRigaCaricoProduzione) As ArrayList
        ' Returns the program's load rows in date order, optionally limited to a single row type,
        ' or Nothing on error.
        Try

            Dim RefCaricoProduzione As ArrayList

            RefCaricoProduzione = New ArrayList

            Dim SQLString As String
            SQLString = "SELECT * FROM dt_ordprz_simu_gg"
            ' If ChiaveProgramma is 0 or negative, every selected row fails the positive-key test
            ' below and takes the phase branch instead of the program branch.
            SQLString = SQLString & " WHERE CHIAVEPROGRAMMA=" & ChiaveProgramma
            ' Maps each known enum value to its TIPORIGA code. Any other value adds no condition,
            ' so rows of all types are returned.
            Select Case TipoRiga
                Case TipoRigaCaricoProduzione.OrdineProduzioneProgrammato
                    SQLString = SQLString & " AND TIPORIGA='OP'"
                Case TipoRigaCaricoProduzione.OridineProduzionePrevisione
                    SQLString = SQLString & " AND TIPORIGA='OL'"
                Case TipoRigaCaricoProduzione.OridineProduzioneRilevato
                    SQLString = SQLString & " AND TIPORIGA='OR'"
                Case TipoRigaCaricoProduzione.PropostaProduzione
                    SQLString = SQLString & " AND TIPORIGA='PP'"
            End Select
            ' Sorted by day only, so rows sharing a day come back in whatever order the database
            ' returns them.
            SQLString = SQLString & " ORDER BY DATA"

            Dim DBRecordset As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBRecordset = New OdbcCommand(SQLString, DBdata)
            Else
                DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If


            Dim DBAdapter As New OdbcDataAdapter(DBRecordset)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)

            ' Per-row span lookup, the same as in the plant and date read. With a positive
            ' ChiaveProgramma every row gets the same program span.
            For Each DBRow As DataRow In DBTable.Rows
                Dim DataInizioCarico As Integer = 0
                Dim DataFineCarico As Integer = 0
                Dim DataInizioCaricoFase As Integer = 0
                Dim DataFineCaricoFase As Integer = 0


                'se il carico ha chiave programma > 0 
                'devo rileggere la data inizio dell'ordine produzione e la data fine dell'ordine produzione
                If DBRow.Item("CHIAVEPROGRAMMA") > 0 Then

                    ' Two extra queries per row are run even when consecutive rows share the same
                    ' program, so a program with many days repeats the same MIN and MAX lookups.
                    SQLString = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & DBRow.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataInizioCarico = CInt(DBRecordset.ExecuteScalar)

                    SQLString = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & DBRow.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataFineCarico = CInt(DBRecordset.ExecuteScalar)
                Else
                    ' Phase span lookup for rows whose program key is not positive. It works as in
                    ' the plant and date read, with only the phase pair filled.
                    SQLString = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & DBRow.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataInizioCaricoFase = CInt(DBRecordset.ExecuteScalar)

                    SQLString = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & DBRow.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataFineCaricoFase = CInt(DBRecordset.ExecuteScalar)
                End If
                ' The structure is built from the row plus the four dates, with the unused pair
                ' left at 0.
                RefCaricoProduzione.Add(RiempiStrutturaCaricoProduzione(DBRow, DataInizioCarico, DataFineCarico, DataInizioCaricoFase, DataFineCaricoFase))

            Next DBRow


            ' The list is ordered by DATA as the query requests.
            Return RefCaricoProduzione

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, reads all load rows of one program without a transaction, and
    ''' closes the connection. It returns Nothing if opening or reading fails.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgramma(ByVal ChiaveProgramma As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            RecuperaListaCarichiProduzioneSimulatoDaProgramma = Me.RecuperaListaCarichiProduzioneSimulatoDaProgramma(DBdata, DBDataTran, ChiaveProgramma)
            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaCarichiProduzioneSimulatoDaProgramma = Nothing
        Finally

            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Forwards to the working overload with no transaction, for callers that hold an open
    ''' connection without a pending transaction.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgramma(ByRef DBdata As OdbcConnection, ByVal ChiaveProgramma As Integer) As ArrayList
        Try
            RecuperaListaCarichiProduzioneSimulatoDaProgramma = Me.RecuperaListaCarichiProduzioneSimulatoDaProgramma(DBdata, Nothing, ChiaveProgramma)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaCarichiProduzioneSimulatoDaProgramma = Nothing
        End Try
    End Function

    ''' ---------------------------------------------------
    ''' <summary>
    ''' Ricerca e compila gli oggetti riferiti al carico di produzione dal programma passato
    ''' </summary>
    ''' <param name="ChiaveProgramma"></param>
    ''' ----------------------------------------------------
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As ArrayList
        ' Like the row-type read, but without a TIPORIGA filter, so every row type of the program
        ' is returned in date order.
        Try

            Dim RefCaricoProduzione As ArrayList

            RefCaricoProduzione = New ArrayList

            Dim SQLString As String
            ' ChiaveProgramma is concatenated as a number. A key with no rows yields an empty
            ' list.
            SQLString = "SELECT * FROM dt_ordprz_simu_gg"
            SQLString = SQLString & " WHERE CHIAVEPROGRAMMA=" & ChiaveProgramma
            SQLString = SQLString & " ORDER BY DATA"

            Dim DBRecordset As OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                DBRecordset = New OdbcCommand(SQLString, DBdata)
            Else
                DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            Dim DBAdapter As New OdbcDataAdapter(DBRecordset)
            Dim DBTable As New DataTable
            DBAdapter.Fill(DBTable)

            ' Each row is enriched with either the program span or the phase span before being
            ' added, using the same rule as the other readers.
            For Each DBRow As DataRow In DBTable.Rows
                Dim DataInizioCarico As Integer = 0
                Dim DataFineCarico As Integer = 0
                Dim DataInizioCaricoFase As Integer = 0
                Dim DataFineCaricoFase As Integer = 0


                'se il carico ha chiave programma > 0 
                'devo rileggere la data inizio dell'ordine produzione e la data fine dell'ordine produzione
                If DBRow.Item("CHIAVEPROGRAMMA") > 0 Then

                    ' The program span covers all simulated days of the program. It is recomputed
                    ' for every row, even though every row selected here shares the same key.
                    SQLString = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & DBRow.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataInizioCarico = CInt(DBRecordset.ExecuteScalar)

                    SQLString = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEPROGRAMMA=" & DBRow.Item("CHIAVEPROGRAMMA")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataFineCarico = CInt(DBRecordset.ExecuteScalar)
                Else
                    ' Reached only when ChiaveProgramma is 0 or negative. The span then comes from
                    ' the row's phase key.
                    SQLString = "SELECT MIN(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & DBRow.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataInizioCaricoFase = CInt(DBRecordset.ExecuteScalar)

                    SQLString = "SELECT MAX(DATA) FROM dt_ordprz_simu_gg WHERE CHIAVEFASE=" & DBRow.Item("CHIAVEFASE")
                    If DBdataTran Is Nothing Then
                        DBRecordset = New OdbcCommand(SQLString, DBdata)
                    Else
                        DBRecordset = New OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    DataFineCaricoFase = CInt(DBRecordset.ExecuteScalar)
                End If
                RefCaricoProduzione.Add(RiempiStrutturaCaricoProduzione(DBRow, DataInizioCarico, DataFineCarico, DataInizioCaricoFase, DataFineCaricoFase))

            Next DBRow


            ' Returns the rows in DATA order, each carrying its span dates.
            Return RefCaricoProduzione

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection, reads one program's load rows for a given day without a
    ''' transaction through the four-argument overload, and closes the connection. It returns
    ''' Nothing if opening or reading fails.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgrammaData(ByVal ChiaveProgramma As Integer, ByVal DataCarico As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try

            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaData = Me.RecuperaListaCarichiProduzioneSimulatoDaProgrammaData(DBdata, DBDataTran, ChiaveProgramma, DataCarico)
            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaData = Nothing
        Finally

            If Not DBdata.State = ConnectionState.Closed Then
                DBdata.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Forwards to the four-argument overload with Nothing as the transaction, for callers holding
    ''' an open connection with no pending transaction.
    ''' </summary>
    Public Function RecuperaListaCarichiProduzioneSimulatoDaProgrammaData(ByRef DBdata As OdbcConnection, ByVal ChiaveProgramma As Integer, ByVal DataCarico As Integer) As ArrayList
        Try
            ' The result of the working overload is returned unchanged, so Nothing from it also
            ' reaches the caller as Nothing.
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaData = Me.RecuperaListaCarichiProduzioneSimulatoDaProgrammaData(DBdata, Nothing, ChiaveProgramma, DataCarico)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaListaCarichiProduzioneSimulatoDaProgrammaData = Nothing
        End Try

    End Function

#End Region

End Class
