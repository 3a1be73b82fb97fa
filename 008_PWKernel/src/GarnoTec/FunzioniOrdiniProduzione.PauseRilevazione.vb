' Reads, inserts, updates and deletes pause records in table dt_ordprz_ril_pau, each tied to an
' order, a phase and a parent reading key, and reads serial records from dt_ordprz_sn. Most
' operations are layered: an overload without a connection opens its own ODBC connection from
' Login.DBAziendaString (plus a transaction for writes) and delegates to an overload that works on
' a caller-supplied connection and optional transaction. Every method logs exceptions through
' Utility.LogRecord and returns Nothing, -1 or False instead of throwing, so callers must test
' results. Writes with AggRilevazione reload the parent reading and rewrite it through
' ModificaRilevazioneOreConDifettositaEPause on the same transaction.
Imports PWKernel
Imports System.Web
Imports System.Data.Odbc
Imports TelnoVan.Constants
Imports System.IO
Imports FileManager

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniProduzione

#Region "Pausa Rilevazione Ore"


    ''' <summary>
    ''' Maps the enumerator's current row to a PausaRilevazioneOre, so the caller must already have
    ''' called MoveNext. If any column is missing or fails to convert, the error is logged and
    ''' Nothing is returned, and callers pass that Nothing on as the element.
    ''' </summary>
    Private Function RiempiStrutturaPausaRilevazioneOre(ByVal RigheDati As IEnumerator(Of DataRow)) As PausaRilevazioneOre
        Try
            Dim tmp As New PausaRilevazioneOre()
            tmp.Chiave = RigheDati.Current("CHIAVE")
            tmp.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            tmp.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            tmp.ChiaveRilevazione = RigheDati.Current("CHIAVERILEVAZIONE")
            tmp.DataOraInizio = RigheDati.Current("DATAORAINIZIO")
            ' A database null end time becomes the year-1, January 1 midnight value.
            ' InserisciPausaRilevazioneOre_Dati turns that same value back into SQL null, so an
            ' open pause survives a read and re-insert round trip.
            If RigheDati.Current("DATAORAFINE") Is DBNull.Value Then
                tmp.DataOraFine = DateTime.ParseExact("00010101 00:00:00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo())
            Else
                tmp.DataOraFine = RigheDati.Current("DATAORAFINE")
            End If
            tmp.TotaleOre = RigheDati.Current("TOTALEORE")
            tmp.Motivazione = RigheDati.Current("MOTIVAZIONE")
            Return tmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection with no transaction and delegates. The Finally block closes
    ''' the connection even when the lookup throws.
    ''' </summary>
    Public Function RecuperaPausaRilevazioneOre(ByVal Chiave As Integer) As PausaRilevazioneOre
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Elemento As PausaRilevazioneOre = RecuperaPausaRilevazioneOre(DBData, Chiave)
            DBData.Close()
            Return Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction, so the command is built without one.
    ''' </summary>
    Public Function RecuperaPausaRilevazioneOre(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As PausaRilevazioneOre
        Try
            Return RecuperaPausaRilevazioneOre(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one pause by primary key. Each row overwrites elemento, so the last row wins. With no
    ''' matching row, the freshly constructed, unfilled object is returned rather than Nothing;
    ''' callers such as ModificaPausaRilevazioneOre detect this by testing Chiave.
    ''' </summary>
    Public Function RecuperaPausaRilevazioneOre(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As PausaRilevazioneOre
        Try
            Dim elemento As New PausaRilevazioneOre
            Dim Sql As String = "SELECT * FROM dt_ordprz_ril_pau" &
                                " WHERE CHIAVE=" & Chiave
            Dim CmdDB As OdbcCommand
            ' The transaction must be attached when one is open on the connection, so the read can
            ' see rows written earlier in that same transaction.
            If DBDataTran IsNot Nothing Then
                CmdDB = New OdbcCommand(Sql, DBData, DBDataTran)
            Else
                CmdDB = New OdbcCommand(Sql, DBData)
            End If
            Dim DAikIn As New OdbcDataAdapter(CmdDB)
            Dim DTab As New DataTable
            DAikIn.Fill(DTab)
            Dim Riga As IEnumerator(Of DataRow) = DTab.Rows.GetEnumerator()
            While Riga.MoveNext
                elemento = RiempiStrutturaPausaRilevazioneOre(Riga)
            End While
            Return elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, returns all pauses of one reading, and closes the connection in
    ''' Finally on every path.
    ''' </summary>
    Public Function RecuperaPauseRilevazioniDaChiaveRilevazione(ByVal ChiaveRilevazione As Integer) As ArrayList
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Elementi As ArrayList = RecuperaPauseRilevazioniDaChiaveRilevazione(DBData, Nothing, ChiaveRilevazione)
            DBData.Close()
            Return Elementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaPauseRilevazioniDaChiaveRilevazione(ByRef DBData As OdbcConnection, ByVal ChiaveRilevazione As Integer) As ArrayList
        Try
            Return RecuperaPauseRilevazioniDaChiaveRilevazione(DBData, Nothing, ChiaveRilevazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns an ArrayList of PausaRilevazioneOre, one per row with the given reading key, in the
    ''' order the database returns them. A reading with no pauses gives an empty list, and a query
    ''' failure gives Nothing. A row that fails mapping adds a Nothing entry.
    ''' </summary>
    Public Function RecuperaPauseRilevazioniDaChiaveRilevazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRilevazione As Integer) As ArrayList
        Try
            Dim elementi As New ArrayList
            Dim Sql As String = "SELECT * FROM dt_ordprz_ril_pau" &
                                " WHERE CHIAVERILEVAZIONE=" & ChiaveRilevazione
            Dim CmdDB As OdbcCommand
            If DBDataTran IsNot Nothing Then
                CmdDB = New OdbcCommand(Sql, DBData, DBDataTran)
            Else
                CmdDB = New OdbcCommand(Sql, DBData)
            End If
            Dim DAikIn As New OdbcDataAdapter(CmdDB)
            Dim DTab As New DataTable
            DAikIn.Fill(DTab)
            Dim Riga As IEnumerator(Of DataRow) = DTab.Rows.GetEnumerator()
            While Riga.MoveNext
                elementi.Add(RiempiStrutturaPausaRilevazioneOre(Riga))
            End While
            Return elementi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert: runs the insert in its own transaction and commits only when a positive
    ''' key comes back. This overload never refreshes the parent reading.
    ''' </summary>
    Public Function InserisciPausaRilevazioneOre(ByVal ChiaveOrdine As Integer,
                                                 ByVal ChiaveFase As Integer,
                                                 ByVal ChiaveRilevazione As Integer,
                                                 ByVal DataOraInizio As Date,
                                                 ByVal DataOraFine As Date,
                                                 ByVal Motivazione As String) As Integer

        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim TotaleOre As Decimal = 0
            ' TotaleOre stays 0 for an open pause. It is computed only when Utility.IsDate accepts
            ' the end date's yyyyMMdd form and the year is after 1. Example: start 10:00, end
            ' 11:30 gives 1.5.
            If Utility.IsDate(DataOraFine.ToString("yyyyMMdd")) AndAlso DataOraFine.Year > 1 Then
                TotaleOre = DataOraFine.Subtract(DataOraInizio).TotalHours
            End If
            Dim Chiave As Integer = InserisciPausaRilevazioneOre_Dati(DBData, DBDataTran, ChiaveOrdine, ChiaveFase, ChiaveRilevazione, DataOraInizio, DataOraFine, TotaleOre, Motivazione)
            ' A non-positive key from the data method is turned into an exception, so the Catch
            ' block rolls back instead of committing.
            If Chiave <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre_Dati")
            DBDataTran.Commit()
            DBData.Close()
            Return Chiave
        Catch ex As Exception
            ' The rollback runs only once BeginTransaction has succeeded. An error while opening
            ' leaves DBDataTran as Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Transactional insert for callers that own the connection and transaction. It never commits
    ''' or rolls back: on failure it returns -1 and leaves the rollback to the caller. dbDataRead is
    ''' only forwarded to the parent refresh.
    ''' </summary>
    Public Function InserisciPausaRilevazioneOre(ByRef dbDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                 ByVal ChiaveOrdine As Integer,
                                                 ByVal ChiaveFase As Integer,
                                                 ByVal ChiaveRilevazione As Integer,
                                                 ByVal DataOraInizio As Date,
                                                 ByVal DataOraFine As Date,
                                                 ByVal Motivazione As String,
                                                 ByVal AggRilevazione As Boolean,
                                                 ByVal AggProgrammaProduzione As Boolean,
                                                 ByVal AggFase As Boolean,
                                                 ByVal AggOrdine As Boolean) As Integer
        Try
            Dim TotaleOre As Decimal = 0
            ' TotaleOre is derived here the same way as in the standalone overload: the end must
            ' pass Utility.IsDate and have a year after 1, otherwise it is 0.
            If Utility.IsDate(DataOraFine.ToString("yyyyMMdd")) AndAlso DataOraFine.Year > 1 Then
                TotaleOre = DataOraFine.Subtract(DataOraInizio).TotalHours
            End If
            Dim Chiave As Integer = InserisciPausaRilevazioneOre_Dati(DBData, DBDataTran, ChiaveOrdine, ChiaveFase, ChiaveRilevazione, DataOraInizio, DataOraFine, TotaleOre, Motivazione)
            If Chiave <= 0 Then Throw New Exception("er_InserisciPausaRilevazioneOre_Dati")
            ' With AggRilevazione, the parent reading is reloaded inside the same transaction and
            ' rewritten with its own stored values. The three Agg flags are passed along, so the
            ' recalculation can cascade to the production programme, phase and order.
            If AggRilevazione Then
                Dim Record As RilevazioneOre = Me.RecuperaRilevazioneOre(DBData, DBDataTran, ChiaveRilevazione)
                ' A missing parent reading aborts the insert with -1, but the pause row already
                ' written stays in the caller's transaction until the caller rolls it back.
                If Record.Chiave <= 0 Then Throw New Exception("er_RecuperaRilevazioneOre")
                If Not Me.ModificaRilevazioneOreConDifettositaEPause(dbDataRead, DBData, DBDataTran, ChiaveRilevazione, Record.DataOraInizio,
                                                                                                                          Record.DataOraFine,
                                                                                                                          Record.NumDipendenti,
                                                                                                                          Record.CodiceDipendente,
                                                                                                                          Record.Quantita,
                                                                                                                          Record.QuantitaSpecifica,
                                                                                                                          Record.QuantitaControllata,
                                                                                                                          "",
                                                                                                                          Record.NumeroMacchine,
                                                                                                                          AggProgrammaProduzione,
                                                                                                                          AggFase,
                                                                                                                          AggOrdine, Record.Peso) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes one pause row and returns its new key, or -1 on failure. It needs an open
    ''' transaction, because both the key lookup and the insert are attached to DBDataTran.
    ''' </summary>
    Private Function InserisciPausaRilevazioneOre_Dati(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByVal ChiaveOrdine As Integer,
                                                      ByVal ChiaveFase As Integer,
                                                      ByVal ChiaveRilevazione As Integer,
                                                      ByVal DataOraInizio As Date,
                                                      ByVal DataOraFine As Date,
                                                      ByVal TotaleOre As Decimal,
                                                      ByVal Motivazione As String) As Integer
        Try
            Dim Chiave As Integer = 1
            ' The key is MAX(CHIAVE)+1 over the whole table, not per reading. Example: a current
            ' maximum of 41 gives 42.
            Dim Sql As String = "SELECT MAX(CHIAVE) FROM dt_ordprz_ril_pau"
            Dim Comando As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            ' Concatenating with an empty string turns the DBNull from an empty table into "", so
            ' the key stays at its default of 1.
            Dim UltChiave As String = Comando.ExecuteScalar() & ""
            If UltChiave <> "" Then
                Chiave = Integer.Parse(UltChiave) + 1
            End If
            ' The audit columns are filled with fixed values: INUSE is 0, the user and program
            ' in-use fields are empty, PWDATA is the server timestamp, and STATO is empty. The
            ' author fields come from the Login session.
            Sql = "INSERT INTO dt_ordprz_ril_pau (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Sql &= "CHIAVEORDINE,CHIAVEFASE,CHIAVERILEVAZIONE,DATAORAINIZIO,DATAORAFINE,TOTALEORE,MOTIVAZIONE)"
            Sql &= " VALUES(0,'','',"
            Sql &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Sql &= "'" & Utility.ValidateString(Login.Azienda, Utility.MatchType.Alfanumeric) & "','',"
            Sql &= Chiave & ","
            Sql &= ChiaveOrdine & ","
            Sql &= ChiaveFase & ","
            Sql &= ChiaveRilevazione & ","
            ' Dates are written as invariant-culture yyyy-MM-dd HH:mm:ss literals, so the SQL text
            ' does not depend on the thread culture.
            Sql &= "'" & DataOraInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' The year-1, January 1 value marks an open pause and is stored as SQL null, mirroring
            ' how RiempiStrutturaPausaRilevazioneOre reads a null end.
            If DataOraFine.Year = 1 AndAlso DataOraFine.Month = 1 AndAlso DataOraFine.Day = 1 Then
                Sql &= "null,"
            Else
                Sql &= "'" & DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            ' The value is rounded to 6 decimals and any decimal comma is swapped for a point, so
            ' a culture that prints 1,5 still yields the SQL number 1.5.
            Sql &= Math.Round(TotaleOre, 6).ToString().Replace(",", ".") & ","
            Sql &= "'" & Utility.ValidateString(Motivazione, Utility.MatchType.Alfanumeric) & "')"
            Comando = New OdbcCommand(Sql, DBData, DBDataTran)
            ' Exactly one affected row is required; any other count is treated as a failure and
            ' gives -1.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciPausaRilevazioneOre_Dati")
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Standalone update: opens a write connection with a transaction, plus a second connection
    ''' with no transaction that is passed down as dbDataRead. It commits only when the
    ''' transactional overload succeeds, and closes both connections in Finally.
    ''' </summary>
    Public Function ModificaPausaRilevazioneOre(ByVal ChiavePausa As Integer,
                                 ByVal DataOraInizio As Date,
                                 ByVal DataOraFine As Date,
                                 ByVal Motivazione As String,
                                 ByVal AggRilevazione As Boolean,
                                 ByVal AggProgrammaProduzione As Boolean,
                                 ByVal AggFase As Boolean,
                                 ByVal AggOrdine As Boolean) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataRead As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            If Not ModificaPausaRilevazioneOre(DBDataRead, DBData, DBDataTran, ChiavePausa, DataOraInizio, DataOraFine, Motivazione, AggRilevazione, AggProgrammaProduzione, AggFase, AggOrdine) Then Throw New Exception("er_ModificaPausaRilevazioneOre")
            DBDataTran.Commit()
            DBData.Close()
            DBDataRead.Close()
            Return True
        Catch ex As Exception
            ' A failure rolls back the pause update and any parent recalculation together, because
            ' both ran on DBDataTran.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a pause inside the caller's transaction and can refresh the parent reading. The
    ''' caller owns commit and rollback.
    ''' </summary>
    Public Function ModificaPausaRilevazioneOre(ByRef dbDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                 ByVal ChiavePausa As Integer,
                                                 ByVal DataOraInizio As Date,
                                                 ByVal DataOraFine As Date,
                                                 ByVal Motivazione As String,
                                                 ByVal AggRilevazione As Boolean,
                                                 ByVal AggProgrammaProduzione As Boolean,
                                                 ByVal AggFase As Boolean,
                                                 ByVal AggOrdine As Boolean) As Boolean
        Try
            ' The existing row is loaded first. The caller passes only the pause key, and the
            ' parent reading key needed for the refresh comes from this record. A missing pause
            ' fails the whole update.
            Dim Record As PausaRilevazioneOre = RecuperaPausaRilevazioneOre(DBData, DBDataTran, ChiavePausa)
            If Record.Chiave <= 0 Then Throw New Exception("er_RecuperaPausaRilevazioneOre")

            Dim TotaleOre As Decimal = 0
            ' TotaleOre is recomputed from the new times, using the same rule as the insert paths.
            If Utility.IsDate(DataOraFine.ToString("yyyyMMdd")) AndAlso DataOraFine.Year > 1 Then
                TotaleOre = DataOraFine.Subtract(DataOraInizio).TotalHours
            End If
            ' The pause row is updated before the parent refresh, so the refresh, running on the
            ' same transaction, sees the changed row.
            If Not ModificaPausaRilevazioneOre_Dati(DBData, DBDataTran, ChiavePausa, DataOraInizio, DataOraFine, TotaleOre, Motivazione) Then Throw New Exception("er_ModificaPausaRilevazioneOre_Dati")

            If AggRilevazione Then
                ' The parent reading is rewritten with its own stored fields, note included. This
                ' re-runs its recalculation with the Agg flags forwarded.
                Dim r As RilevazioneOre = RecuperaRilevazioneOre(DBData, DBDataTran, Record.ChiaveRilevazione)
                If Not Me.ModificaRilevazioneOreConDifettositaEPause(dbDataRead, DBData, DBDataTran, Record.ChiaveRilevazione, r.DataOraInizio, r.DataOraFine, r.NumDipendenti, r.CodiceDipendente, r.Quantita, r.QuantitaSpecifica, r.QuantitaControllata, r.Nota, r.NumeroMacchine, AggProgrammaProduzione, AggFase, AggOrdine, r.Peso) Then Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the times, total, reason and audit fields of one pause. It returns True only when
    ''' exactly one row changes, so a nonexistent key gives False.
    ''' </summary>
    Private Function ModificaPausaRilevazioneOre_Dati(ByRef DBData As OdbcConnection,
                                                      ByRef DBDataTran As OdbcTransaction,
                                                      ByVal ChiavePausa As Integer,
                                                      ByVal DataOraInizio As Date,
                                                      ByVal DataOraFine As Date,
                                                      ByVal TotaleOre As Decimal,
                                                      ByVal Motivazione As String) As Boolean
        Try
            Dim Sql As String = "UPDATE dt_ordprz_ril_pau"
            Sql &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE='" & Login.Utente & "',"
            Sql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql &= " DATAORAINIZIO='" & DataOraInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' Unlike the insert, this path always writes the end time as a literal. The year-1
            ' value is therefore stored as a date, not as null.
            Sql &= " DATAORAFINE='" & DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"

            Sql &= " TOTALEORE=" & Math.Round(TotaleOre, 6).ToString().Replace(",", ".") & ","
            ' The reason is bound as an ODBC positional ? parameter, not concatenated into the
            ' SQL. ODBC binds by position, so the parameter name is not used for matching.
            Sql &= " MOTIVAZIONE=?"

            Sql &= " WHERE CHIAVE=" & ChiavePausa

            Dim Comando As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
            ' A Nothing reason is bound as an empty string.
            Comando.Parameters.AddWithValue("@MOTIVAZIONE", If(Motivazione, ""))
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaMovimentoMagazzino_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete: runs in its own transaction, commits only on success and rolls back
    ''' otherwise. The parent reading is not recalculated.
    ''' </summary>
    Public Function EliminaPausaRilevazioneOre(ByVal ChiavePausa As Integer) As Boolean
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaPausaRilevazioneOre(DBData, DBDataTran, ChiavePausa) Then Throw New Exception("er_EliminaPausaRilevazioneOre")
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the key condition as "CHIAVE=n" and lets Utility.DeleteRecord remove the row within
    ''' the given transaction. Any result other than one deleted row counts as failure and returns
    ''' False.
    ''' </summary>
    Public Function EliminaPausaRilevazioneOre(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiavePausa As Integer) As Boolean
        Try
            Dim chiaviPrimarie As New Specialized.StringCollection
            chiaviPrimarie.Add("CHIAVE=" & ChiavePausa)
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_ordprz_ril_pau", chiaviPrimarie, True) <> 1 Then Throw New Exception("er_EliminaPausaRilevazioneOre")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ' SERIALI PRODOTTI IN RILEVAZIONE
#Region "Seriali Rilevazione Ordini Produzione"

    ''' <summary>
    ''' Maps the enumerator's current row to a SerialeRilevazione after MoveNext has been called.
    ''' Any missing column or conversion error is logged and gives Nothing.
    ''' </summary>
    Public Function RiempiStrutturaSerialeProdottoRilevazione(ByVal RigheDati As IEnumerator(Of DataRow)) As SerialeRilevazione

        Try
            Dim tmp As New SerialeRilevazione()

            tmp.Chiave = RigheDati.Current("CHIAVE")
            tmp.ChiaveRilevazione = RigheDati.Current("CHIAVERILEVAZIONE")
            tmp.ChiaveProgramma = RigheDati.Current("CHIAVEPROGRAMMA")
            tmp.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            tmp.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            tmp.CodiceSeriale = RigheDati.Current("CODICESERIALE")
            tmp.StatoRilevazione = RigheDati.Current("STATORILEVAZIONE")
            tmp.Errore = RigheDati.Current("ERRORE")

            Return tmp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to read one serial by key, and closes the connection in Finally.
    ''' </summary>
    Public Function RecuperaSerialeRilevazione(ByVal Chiave As Integer) As SerialeRilevazione

        Dim DBData As New OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Elemento As SerialeRilevazione = RecuperaSerialeRilevazione(DBData, Chiave)

            DBData.Close()

            Return Elemento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delegates with a Nothing transaction.
    ''' </summary>
    Public Function RecuperaSerialeRilevazione(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As SerialeRilevazione

        Try
            Return RecuperaSerialeRilevazione(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one serial by key, restricted to the current company. A key that belongs to another
    ''' company, or no match at all, returns the unfilled new object rather than Nothing. If several
    ''' rows match, the last one wins.
    ''' </summary>
    Public Function RecuperaSerialeRilevazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As SerialeRilevazione
        Try
            Dim Elemento As New SerialeRilevazione

            'imposto la query
            Dim Sql As String = "SELECT * FROM dt_ordprz_sn" &
                                " WHERE DITTA=? AND " &
                                    " CHIAVE=" & Chiave

            Dim CmdDB As OdbcCommand
            If DBDataTran IsNot Nothing Then
                CmdDB = New OdbcCommand(Sql, DBData, DBDataTran)
            Else
                CmdDB = New OdbcCommand(Sql, DBData)
            End If
            ' The DITTA filter is bound as a positional parameter, with Nothing becoming an empty
            ' string. Its order must match the ? in the WHERE clause.
            CmdDB.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))

            Dim DAikIn As New OdbcDataAdapter(CmdDB)
            Dim DTab As New DataTable
            DAikIn.Fill(DTab)
            Dim Riga As IEnumerator(Of DataRow) = DTab.Rows.GetEnumerator()
            While Riga.MoveNext
                Elemento = RiempiStrutturaSerialeProdottoRilevazione(Riga)
            End While

            Return Elemento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a connection, a serial
    ''' code and a reading key. The Finally block closes the connection whether or not that lookup
    ''' succeeds.
    ''' </summary>
    Public Function RecuperaSerialeRilevazioneDaRilevazione(ByVal Seriale As String, ByVal ChiaveRilevazione As Integer) As SerialeRilevazione

        Dim DBData As New OdbcConnection()

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Elemento As SerialeRilevazione = RecuperaSerialeRilevazioneDaRilevazione(DBData, Seriale, ChiaveRilevazione)

            DBData.Close()

            Return Elemento

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function


#End Region

End Class
End Namespace
