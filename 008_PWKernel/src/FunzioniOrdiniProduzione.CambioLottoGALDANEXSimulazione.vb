' Reads, inserts and deletes component lot-change detections in galdanex_ordprz_rilottoc, and
' rebuilds or confirms a production-programming simulation kept in dt_ordprz_simu and
' dt_ordprz_simu_gg. Each operation is layered. The outer overload opens its own connection from
' Login.DBAziendaString, and for writes a transaction as well. It then delegates to the overload
' that takes a connection and a transaction, and closes the connection in Finally. Exceptions are
' logged through Utility.LogRecord and turned into Nothing, 0 or False instead of being rethrown,
' so every caller must check the returned value. Company, user, session and program values stamped
' into the rows all come from Login.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione

#Region "Rilevazione cambio lotto componente GALDANEX"

    ''' <summary>
    ''' Opens a connection with no transaction and delegates to the three-argument overload. An
    ''' order with no detections yields an empty ArrayList, while any failure yields Nothing,
    ''' because the inner overload's own Nothing passes straight through. Callers can therefore tell
    ''' "nothing found" apart from an error.
    ''' </summary>
    Public Function RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(ChiaveOrdine As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            Result = RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(DBdata, DBdataTran, ChiaveOrdine)
            ' Closing here leaves the Finally check to handle only the paths where an exception
            ' skipped this line.
            DBdata.Close()
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection and use no transaction. The connection is
    ''' neither opened nor closed here, so the caller keeps ownership of it.
    ''' </summary>
    Public Function RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(ByRef DBdata As OdbcConnection, ChiaveOrdine As Integer) As ArrayList
        Try
            Dim Result As ArrayList
            Result = RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shared query body. The command is built with or without the transaction, so the same code
    ''' serves both the standalone and the transactional callers. ChiaveOrdine is an Integer, so the
    ''' concatenated text holds only digits and an optional minus sign.
    ''' </summary>
    Public Function RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer) As ArrayList
        Try
            Dim Result As New ArrayList, Sql As String, CmdSql As OdbcCommand

            ' Seleziona tutte rilevazioni cambio lotto componente
            Sql = "SELECT * FROM galdanex_ordprz_rilottoc WHERE CHIAVEORDINE=" & ChiaveOrdine
            ' Rows come back in ascending DATAORA order, so index 0 of the result is the earliest
            ' detection.
            Sql &= " ORDER BY DATAORA"
            CmdSql = Nothing
            If DBdataTran Is Nothing Then
                CmdSql = New OdbcCommand(Sql, DBdata)
            Else
                CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim ad As New OdbcDataAdapter(CmdSql)
            Dim TabPrg As New DataTable
            ad.Fill(TabPrg)
            ' Each row's enumerator position is passed to
            ' RiempiStrutturaRilevazioneCambioLottoComponenteGALDANEX, and its result is appended.
            ' The list therefore keeps the query order, one entry per row.
            Dim RigheDati As IEnumerator(Of DataRow) = TabPrg.Rows.GetEnumerator
            While RigheDati.MoveNext
                Dim Record As RilevazioneCambioLottoComponenteGALDANEX

                Record = RiempiStrutturaRilevazioneCambioLottoComponenteGALDANEX(RigheDati)
                Result.Add(Record)
            End While

            ' *** RESULT
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveOrdine = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same connection-owning wrapper as the order-key version, but the lookup is done by the
    ''' detection key instead of the order key.
    ''' </summary>
    Public Function RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre(ChiaveRilevazione As Integer) As ArrayList
        Dim DBdata As New OdbcConnection

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            Result = RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)
            DBdata.Close()
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Variant for a caller-owned open connection without a transaction. The connection is left
    ''' open on return.
    ''' </summary>
    Public Function RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre(ByRef DBdata As OdbcConnection, ChiaveRilevazione As Integer) As ArrayList
        Try
            Dim Result As ArrayList
            Result = RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre(DBdata, Nothing, ChiaveRilevazione)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query pattern as the order-key version, filtered on CHIAVERILEVAZIONECAMBIO and sorted
    ''' by DATAORA.
    ''' </summary>
    Public Function RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRilevazione As Integer) As ArrayList
        Try
            Dim Result As New ArrayList, Sql As String, CmdSql As OdbcCommand

            ' Seleziona tutte rilevazioni cambio lotto componente
            Sql = "SELECT * FROM galdanex_ordprz_rilottoc WHERE CHIAVERILEVAZIONECAMBIO=" & ChiaveRilevazione
            Sql &= " ORDER BY DATAORA"
            CmdSql = Nothing
            If DBdataTran Is Nothing Then
                CmdSql = New OdbcCommand(Sql, DBdata)
            Else
                CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim ad As New OdbcDataAdapter(CmdSql)
            Dim TabPrg As New DataTable
            ad.Fill(TabPrg)
            Dim RigheDati As IEnumerator(Of DataRow) = TabPrg.Rows.GetEnumerator
            While RigheDati.MoveNext
                Dim Record As RilevazioneCambioLottoComponenteGALDANEX

                Record = RiempiStrutturaRilevazioneCambioLottoComponenteGALDANEX(RigheDati)
                Result.Add(Record)
            End While

            ' *** RESULT
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRilevazioniCambioLottoComponenteGALDANEXDaChiaveRilevazioneOre = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Runs the insert inside its own transaction and returns the new CHIAVE. The inner overload
    ''' catches its own errors and returns 0 without throwing, so this wrapper commits and still
    ''' returns 0. In both cases 0 is the failure signal for callers.
    ''' </summary>
    Public Function InserisciRilevazioneCambioLottoComponenteGALDANEX(ChiaveOrdine As Integer, ChiaveRilevazioneCambio As Integer, NumeroStampata As Integer, Utente As String, DataOra As Date, Componente As Integer, Prodotto As String, NumeroLottoInterno As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' TRANSACTION START
            DBTran = DBdata.BeginTransaction()

            Dim RitornoRilevazioneCambio As Integer
            ' The same connection and transaction are passed down, so the insert and the key
            ' read-back below see the same uncommitted row.
            RitornoRilevazioneCambio = InserisciRilevazioneCambioLottoComponenteGALDANEX(DBdata, DBTran, ChiaveOrdine, ChiaveRilevazioneCambio, NumeroStampata, Utente, DataOra, Componente, Prodotto, NumeroLottoInterno)

            ' TRANSACTION COMMIT
            DBTran.Commit()
            DBdata.Close()
            InserisciRilevazioneCambioLottoComponenteGALDANEX = RitornoRilevazioneCambio
        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            InserisciRilevazioneCambioLottoComponenteGALDANEX = 0
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The literal values are fixed: INUSE 0, PRGINUSE and STATO empty, and PWDATA the database's
    ''' CURRENT_TIMESTAMP. USERINUSE is set to the session id so the row can be found again below.
    ''' CHIAVE is computed inside the statement as MAX(CHIAVE)+1, or 1 on an empty table: existing
    ''' keys 1 to 7 give 8.
    ''' </summary>
    Public Function InserisciRilevazioneCambioLottoComponenteGALDANEX(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveOrdine As Integer, ChiaveRilevazioneCambio As Integer, _
                                                                 NumeroStampata As Integer, Utente As String, DataOra As Date, Componente As Integer, Prodotto As String, NumeroLottoInterno As String) As Integer
        Try
            Dim CmdSql As OdbcCommand
            Dim Sql As String

            Sql = "INSERT INTO galdanex_ordprz_rilottoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            Sql += "CHIAVEORDINE,CHIAVERILEVAZIONECAMBIO,NUMEROSTAMPATA,UTENTE,DATAORA,COMPONENTE,PRODOTTO,NUMEROLOTTOINTERNO)"
            ' ODBC parameters are positional, so the names given to AddWithValue are ignored. The
            ' Add calls below must stay in the same order as the ? markers: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA, DITTA, UTENTE, PRODOTTO, NUMEROLOTTOINTERNO.
            Sql += " VALUES(0,?,'',"
            Sql += "CURRENT_TIMESTAMP,?,?,?,'',"
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM galdanex_ordprz_rilottoc AS NEWK),"
            Sql += ChiaveOrdine & ","
            Sql += ChiaveRilevazioneCambio & ","
            Sql += NumeroStampata & ","
            Sql += "?,"
            ' The timestamp is written as a quoted literal in invariant culture. Separators and
            ' the 24-hour clock are therefore the same whatever the thread culture, and fractions
            ' of a second are dropped.
            Sql += "'" & DataOra.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Sql += Componente & ","
            Sql += "?,"
            Sql += "?)"

            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Each string that may be Nothing is sent as an empty string rather than as a null
            ' parameter value.
            CmdSql.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            CmdSql.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CmdSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            CmdSql.Parameters.AddWithValue("@UTENTE", If(Utente, ""))
            CmdSql.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            CmdSql.Parameters.AddWithValue("@NUMEROLOTTOINTERNO", If(NumeroLottoInterno, ""))
            ' Exactly one affected row counts as success. Any other count throws, and the handler
            ' below turns that into a return of 0.
            If CmdSql.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRilevazioneCambioLottoComponenteGALDANEX")
            End If

            ' The new key is read back as the highest CHIAVE among rows stamped with this session
            ' id. It runs in the same transaction, so the uncommitted insert is visible to it. If
            ' the query gives an empty result, Result keeps its starting value of 1.
            Dim Result As Integer = 1
            Sql = "SELECT MAX(CHIAVE) FROM galdanex_ordprz_rilottoc WHERE USERINUSE=?"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            ' Concatenating with "" turns an empty scalar into "", so Integer.Parse only ever sees
            ' a returned value.
            Dim IDrec As String = CmdSql.ExecuteScalar & ""
            If IDrec <> "" Then
                Result = Integer.Parse(IDrec)
            End If
            InserisciRilevazioneCambioLottoComponenteGALDANEX = Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciRilevazioneCambioLottoComponenteGALDANEX = 0
        End Try
    End Function

    ''' <summary>
    ''' Deletes one detection by key in its own transaction. A False from the inner overload is
    ''' turned into an exception, so the rollback runs and the caller receives False.
    ''' </summary>
    Public Function EliminaRilevazioneCambioLottoComponenteGALDANEX(Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' TRANSACTION START
            DBTran = DBdata.BeginTransaction()

            Dim Result As Boolean
            Result = EliminaRilevazioneCambioLottoComponenteGALDANEX(DBdata, DBTran, Chiave)
            If Result = False Then
                Throw New Exception("er_EliminaRilevazioneCambioLottoComponenteGALDANEX")
            End If

            ' TRANSACTION COMMIT
            DBTran.Commit()
            DBdata.Close()
            EliminaRilevazioneCambioLottoComponenteGALDANEX = Result
        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            EliminaRilevazioneCambioLottoComponenteGALDANEX = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Utility.DeleteRecord gets a one-entry condition list on CHIAVE, and its returned count must
    ''' be exactly 1. A key that matches no row gives a count other than 1, so the method returns
    ''' False.
    ''' </summary>
    Public Function EliminaRilevazioneCambioLottoComponenteGALDANEX(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Boolean
        Try
            Dim Condizioni As New StringCollection
            Condizioni.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "galdanex_ordprz_rilottoc", Condizioni, True) <> 1 Then
                Throw New Exception("er_EliminaRilevazioneCambioLottoComponenteGALDANEX")
            End If
            EliminaRilevazioneCambioLottoComponenteGALDANEX = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaRilevazioneCambioLottoComponenteGALDANEX = False
        End Try
    End Function

#End Region
#Region "Simulazione programmazione produzione"

    ''' <summary>
    ''' One dt_ordprz_simu header row: its key, who generated the simulation and when, and who last
    ''' updated production from it and when.
    ''' </summary>
    Public Structure SimulazioneProgProd
        Dim Chiave As Integer
        Dim DataOraGenerazione As Date
        Dim UtenteGenerazione As String
        Dim DataOraAggProduz As Date
        Dim UtenteAggProduz As String
    End Structure

    ''' <summary>
    ''' Copies the columns of the enumerator's current row. If any assignment fails, for example a
    ''' DBNull in a String field, the handler returns Nothing. For a Structure that means a default
    ''' instance with Chiave 0 and empty fields, not a null reference.
    ''' </summary>
    Private Function RiempiStrutturaSimulazioneProgProd(RigheDati As IEnumerator(Of DataRow)) As SimulazioneProgProd
        Try
            Dim Result As New SimulazioneProgProd

            Result.Chiave = RigheDati.Current("CHIAVE")
            Result.DataOraGenerazione = RigheDati.Current("DATAORAGENERAZIONE")
            Result.UtenteGenerazione = RigheDati.Current("UTENTEGENERAZIONE")
            Result.DataOraAggProduz = RigheDati.Current("DATAORAAGGPRODUZ")
            Result.UtenteAggProduz = RigheDati.Current("UTENTEAGGPRODUZ")

            RiempiStrutturaSimulazioneProgProd = Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaSimulazioneProgProd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object holding a boxed SimulazioneProgProd.
    ''' The inner overload yields Nothing only when it caught an exception, and in that case a fresh
    ''' default structure is returned instead. In practice callers detect "not found" or "failed" by
    ''' Chiave being 0.
    ''' </summary>
    Public Function RecuperaSimulazioneProgProd(Chiave As Integer)
        Dim DBdata As New OdbcConnection

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result As SimulazioneProgProd
            Dim DBdataTran As OdbcTransaction = Nothing

            Dim Dt = RecuperaSimulazioneProgProd(DBdata, DBdataTran, Chiave)
            If Dt Is Nothing Then
                Dim TmpR As New SimulazioneProgProd

                Result = TmpR
            Else
                Result = CType(Dt, SimulazioneProgProd)
            End If
            DBdata.Close()
            RecuperaSimulazioneProgProd = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaSimulazioneProgProd = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Variant for a caller-owned open connection with no transaction. It forwards Nothing as the
    ''' transaction.
    ''' </summary>
    Public Function RecuperaSimulazioneProgProd(ByRef DBdata As OdbcConnection, Chiave As Integer)
        Try
            RecuperaSimulazioneProgProd = RecuperaSimulazioneProgProd(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaSimulazioneProgProd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Result starts as the default structure, so a key with no row returns a boxed default with
    ''' Chiave 0 rather than Nothing.
    ''' </summary>
    Public Function RecuperaSimulazioneProgProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer)
        Try
            Dim Sql As String, CmdSql As OdbcCommand
            Dim Result As SimulazioneProgProd

            Result = Nothing

            Sql = "SELECT * FROM dt_ordprz_simu WHERE CHIAVE=" & Chiave
            CmdSql = Nothing
            If DBdataTran Is Nothing Then
                CmdSql = New OdbcCommand(Sql, DBdata)
            Else
                CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim ad As New OdbcDataAdapter(CmdSql)
            Dim TabPrg As New DataTable
            ad.Fill(TabPrg)
            Dim RigheDati As IEnumerator(Of DataRow) = TabPrg.Rows.GetEnumerator
            ' Each pass overwrites Result, so the last row returned wins. With no ORDER BY, which
            ' row that is depends on the database if several rows share the key.
            While RigheDati.MoveNext
                Result = RiempiStrutturaSimulazioneProgProd(RigheDati)
            End While

            ' *** RESULT
            RecuperaSimulazioneProgProd = Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaSimulazioneProgProd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the simulation in one transaction. If the inner overload returns False, the
    ''' exception triggers a rollback, which also restores the rows deleted for the company.
    ''' </summary>
    Public Function GeneraSimulazioneProgProd() As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' TRANSACTION START
            DBTran = DBdata.BeginTransaction()

            If GeneraSimulazioneProgProd(DBdata, DBTran) = False Then
                Throw New Exception("er_GeneraSimulazioneProgProd")
            End If

            ' TRANSACTION COMMIT
            DBTran.Commit()
            DBdata.Close()
            GeneraSimulazioneProgProd = True

        Catch ex As Exception
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            GeneraSimulazioneProgProd = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Steps, all in the caller's transaction: delete the company's header and daily rows, compute
    ''' the next header key, insert one new header, then copy recent daily programming rows. The
    ''' counts stored in Result are never checked, so a first run that deletes nothing, or a copy of
    ''' zero rows, still returns True.
    ''' </summary>
    Public Function GeneraSimulazioneProgProd(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Boolean
        Try
            Dim Sql As String
            Dim CmdSql As OdbcCommand
            Dim Result As Integer

            ' Both DELETEs filter on DITTA, so only the current company's existing simulation rows
            ' are removed.
            Sql = "DELETE FROM dt_ordprz_simu WHERE DITTA=?"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Result = CmdSql.ExecuteNonQuery

            Sql = "DELETE FROM dt_ordprz_simu_gg WHERE DITTA=?"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Result = CmdSql.ExecuteNonQuery

            Dim NewChiave As Integer = 1

            ' Rows of other companies may remain, so the new key follows their maximum. When the
            ' table is empty MAX returns NULL and NewChiave stays 1.
            Sql = "SELECT MAX(CHIAVE) FROM dt_ordprz_simu"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dim IDrec = CmdSql.ExecuteScalar
            If (IDrec IsNot Nothing) AndAlso (Not IDrec Is System.DBNull.Value) Then
                NewChiave = Integer.Parse(CStr(IDrec)) + 1
            End If

            Sql = "INSERT INTO dt_ordprz_simu (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Sql += "CHIAVE,DATAORAGENERAZIONE,UTENTEGENERAZIONE,DATAORAAGGPRODUZ,UTENTEAGGPRODUZ)"
            ' Positional parameters follow this order: PWUTENTE, PWPROGRAMMA, DITTA,
            ' UTENTEGENERAZIONE, UTENTEAGGPRODUZ. Unlike the lot-change insert, USERINUSE is left
            ' empty here. Generation and production-update fields both start with the current user
            ' and time.
            Sql += " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Sql += NewChiave & ","
            Sql += "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Sql += "?,"
            Sql += "'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            Sql += "?)"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            CmdSql.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            CmdSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            CmdSql.Parameters.AddWithValue("@UTENTEGENERAZIONE", If(Login.Utente, ""))
            CmdSql.Parameters.AddWithValue("@UTENTEAGGPRODUZ", If(Login.Utente, ""))
            Result = CmdSql.ExecuteNonQuery

            ' Copies every column, including CHIAVE, of this company's dt_ordprz_prog_gg rows with
            ' DATA from one month ago onward. The cut-off is written unquoted as an eight-digit
            ' yyyyMMdd value. AddMonths clamps to the last day of the month, so the 31st of a
            ' month whose previous month has 30 days gives the 30th.
            Sql = "INSERT INTO dt_ordprz_simu_gg (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, " & _
                  "CHIAVE, TIPORIGA, DATA, CHIAVEORDINE, CHIAVEFASE, CHIAVEPROGRAMMA, CODICEPRODOTTO, " & _
                  "UM, QUANTITA, TEMPOTOTALE, IMPIANTO, LINEAPRODUZIONE, REPARTO)" & _
                  " (SELECT INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, " & _
                  "CHIAVE, TIPORIGA, DATA, CHIAVEORDINE, CHIAVEFASE, CHIAVEPROGRAMMA, CODICEPRODOTTO, " & _
                  "UM, QUANTITA, TEMPOTOTALE, IMPIANTO, LINEAPRODUZIONE, REPARTO FROM dt_ordprz_prog_gg " & _
                  "WHERE DITTA=? AND DATA>=" & Date.Now.AddMonths(-1).ToString("yyyyMMdd") & ")"
            CmdSql = New OdbcCommand(Sql, DBdata, DBdataTran)
            CmdSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Result = CmdSql.ExecuteNonQuery

            GeneraSimulazioneProgProd = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            GeneraSimulazioneProgProd = False
        End Try
    End Function

    ''' <summary>
    ''' Opens two connections on the same connection string but starts a transaction only on DBdata.
    ''' The second connection is passed first to the inner overload. DBTran belongs to DBdata alone,
    ''' so the commit or rollback here covers only work done through DBdata. Finally closes both
    ''' connections, whichever step failed.
    ''' </summary>
    Public Function ConfermaSimulazioneProgProd() As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Dim DBdata2 As New OdbcConnection

        Try
            ' DB Azienda
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' TRANSACTION START
            DBTran = DBdata.BeginTransaction()

            DBdata2.ConnectionString = Login.DBAziendaString
            DBdata2.Open()

            If ConfermaSimulazioneProgProd(DBdata2, DBdata, DBTran) = False Then
                Throw New Exception("er_ConfermaSimulazioneProgProd")
            End If

            ' TRANSACTION COMMIT
            DBTran.Commit()
            DBdata.Close()
            DBdata2.Close()
            ConfermaSimulazioneProgProd = True
        Catch ex As Exception
            ' Here the error is logged before the rollback. The returned value is False either
            ' way.
            Utility.LogRecord(ex, Login.Utente)
            If DBTran IsNot Nothing Then
                DBTran.Rollback()
            End If
            ConfermaSimulazioneProgProd = False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBdata2.State <> ConnectionState.Closed Then
                DBdata2.Close()
            End If
        End Try
    End Function

#End Region

End Class
