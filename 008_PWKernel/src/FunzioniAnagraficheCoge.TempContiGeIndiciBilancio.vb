' Provides general-ledger account operations for a partial class: releasing record locks held on
' an_contige, loading rows into the work table tm_contige and clearing it, and reading
' balance-sheet indices from an_indicidibilancio into IndiceDiBilancio objects. Most operations
' come as overloads. A public wrapper opens its own ODBC connection from Login.DBAziendaString,
' begins a transaction, calls the overload that takes an existing connection and transaction, then
' commits, or rolls back on failure. The read methods open a connection without a transaction.
' Exceptions are logged through Utility.LogRecord and turned into False or Nothing instead of
' being rethrown, so every caller must check the return value.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin
Imports System.Runtime.InteropServices


Imports System.DBNull

Partial Public Class FunzioniAnagraficheCoge

#Region "Sblocca Record"

    ''' <summary>
    ''' Runs the unlock in its own connection and transaction so that the release is committed or
    ''' rolled back as one unit. Returns True only after the commit succeeds.
    ''' </summary>
    Public Function SbloccaRecordConto(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            ' The inner overload catches its own exceptions and only returns False, so this check
            ' turns that result into an exception to reach the rollback in the Catch block.
            If Not SbloccaRecordConto(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordConto")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)

            ' The transaction is still Nothing if Open or BeginTransaction failed, so the rollback
            ' is attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False

        Finally

            ' Closes the connection on any path that left it open, including the failure path
            ' after the rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Builds the filter that selects which locks to release and hands it to Utility.DBRecordLock
    ''' for an_contige. It uses the caller's connection and transaction and never commits, so the
    ''' caller decides the outcome.
    ''' </summary>
    Public Function SbloccaRecordConto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                       ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim Selezioni As New Collections.Specialized.StringCollection

            ' With SbloccaInteroLogin the LIKE clause is a prefix match on Login.IDLogin, covering
            ' every USERINUSE value that starts with it (IDLogin "42" gives USERINUSE LIKE'42%').
            ' Otherwise it matches exactly one session value.
            If SbloccaInteroLogin Then
                Selezioni.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The default value "SessionID" works as a marker: when the caller omits the
                ' argument, the current Login.SessionID is used. Any other value is used as given,
                ' with single quotes doubled so it stays inside the SQL literal.
                If SessionID = "SessionID" Then
                    Selezioni.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Selezioni.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If

            ' Limits the release to locks whose PRGINUSE is 'AnagraficheCoge', so rows locked
            ' under other program names are not selected.
            Selezioni.Add("PRGINUSE='AnagraficheCoge'")

            ' A False result from the lock helper becomes an exception, so this overload then logs
            ' it and returns False.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_contige", Selezioni, False, "SessionID", "AnagraficheCoGe", True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)

            Return False

        End Try
    End Function

#End Region

#Region "TM_ContoGe"

    ''' <summary>
    ''' Same wrapper pattern as SbloccaRecordConto: its own connection and transaction around the
    ''' single-row insert, committed only if the inner overload returns True.
    ''' </summary>
    Public Function InserisciTM_ContoGe(ByVal Codice As String, ByVal Desc As String, ByVal TipoConto As TipoConto, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String,
                                        ByVal ContoCespite As Boolean, ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal ValutaDef As String,
                                        ByVal SezConto As SezConto, ByVal UsaAnalitica As Boolean, ByVal Confidenziale As Boolean, ByVal TipoCosto As TipoCosto,
                                        ByVal NrRiga As Integer, ByVal Esito As String) As Boolean

        Dim DBCM As New Odbc.OdbcConnection
        Dim DBCMTran As Odbc.OdbcTransaction = Nothing

        Try
            DBCM.ConnectionString = Login.DBAziendaString
            DBCM.Open()

            DBCMTran = DBCM.BeginTransaction

            If Not InserisciTM_ContoGe(DBCM, DBCMTran, Codice, Desc, TipoConto, VoceDiCosto, CentroDiCosto,
                                       ContoCespite, ContoRiepilogo, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, ValutaDef, SezConto, UsaAnalitica, Confidenziale, TipoCosto, NrRiga, Esito) Then
                Throw New Exception("er_InserisciTM_ContoGe")
            End If

            DBCMTran.Commit()

            DBCM.Close()

            Return True

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)

            If DBCMTran IsNot Nothing Then DBCMTran.Rollback()

            Return False

        Finally

            If DBCM.State <> ConnectionState.Closed Then DBCM.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inserts one row into tm_contige. CHIAVE is computed from the current maximum inside the
    ''' caller's transaction when one is given. Enum arguments are written as their numeric values,
    ''' booleans go through Utility.Convert_BooleanToInt, and strings go through
    ''' Utility.ValidateString inside quotes.
    ''' </summary>
    Public Function InserisciTM_ContoGe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                        ByVal Codice As String, ByVal Desc As String, ByVal TipoConto As TipoConto, ByVal VoceDiCosto As String, ByVal CentroDiCosto As String,
                                        ByVal ContoCespite As Boolean, ByVal ContoRiepilogo As String, ByVal ContoRiepilogoA1 As String, ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String,
                                        ByVal ValutaDef As String, ByVal SezConto As SezConto, ByVal UsaAnalitica As Boolean, ByVal Confidenziale As Boolean, ByVal TipoCosto As TipoCosto,
                                        ByVal NrRiga As Integer, ByVal Esito As String) As Boolean

        Try

            Dim rec As Integer = 0
            ' COALESCE makes the first key 1 on an empty table, because MAX gives NULL and NULL+1
            ' stays NULL. With existing keys 1 to 5, the next key is 6.
            Dim SQLString As String = "SELECT COALESCE(MAX(CHIAVE)+1,1) FROM tm_contige  "
            Dim mycmd As Odbc.OdbcCommand = Nothing

            ' An ODBC command on a connection with an open transaction must be given that
            ' transaction, so the command is built with or without it depending on what the caller
            ' passed.
            If DBdataTran Is Nothing Then
                mycmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                mycmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            ' Appending "" gives a string to test. An empty result leaves rec at 0; otherwise the
            ' text is parsed as an integer.
            Dim myreader As String = mycmd.ExecuteScalar & ""
            If myreader <> "" Then rec = Integer.Parse(myreader)

            'l'indice parte da 1

            SQLString = "INSERT INTO tm_contige(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODICE,DESCRIZIONE,TIPOCONTO,"
            SQLString &= "VOCEDICOSTO,CENTRODICOSTO,CONTOCESPITE,CONTORIEPILOGO,CONTORIEPILOGOA1,CONTORIEPILOGOA2,CONTORIEPILOGOA3,VALUTADEF,SEZCONTO,USAANALITICA,CONFIDENZIALE,TIPOCOSTO,RIGAFILE,ESITO)"
            ' Each new row starts unlocked: INUSE 0 and empty USERINUSE and PRGINUSE, with an
            ' empty STATO. The audit columns get server time, Login.Utente and
            ' Login.ApplicazioneDelTab.
            SQLString &= " VALUES(0,'','',"
            SQLString &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            SQLString &= "'" & Login.Azienda & "','',"
            SQLString &= rec & ","
            SQLString &= "'" & Utility.ValidateString(Codice & "", MatchType.None) & "',"
            SQLString &= "'" & Utility.ValidateString(Desc & "", MatchType.None) & "',"
            ' TipoConto, like SezConto and TipoCosto below, is an enum, so concatenation writes
            ' its underlying number without quotes.
            SQLString &= TipoConto & ","

            SQLString &= "'" & Utility.ValidateString(VoceDiCosto & "", MatchType.None) & "',"
            SQLString &= "'" & Utility.ValidateString(CentroDiCosto & "", MatchType.None) & "',"
            SQLString &= Utility.Convert_BooleanToInt(ContoCespite) & ","
            SQLString &= "'" & Utility.ValidateString(ContoRiepilogo & "", MatchType.None) & "',"
            SQLString &= "'" & Utility.ValidateString(ContoRiepilogoA1 & "", MatchType.None) & "',"
            SQLString &= "'" & Utility.ValidateString(ContoRiepilogoA2 & "", MatchType.None) & "',"
            SQLString &= "'" & Utility.ValidateString(ContoRiepilogoA3 & "", MatchType.None) & "',"
            SQLString &= "'" & Utility.ValidateString(ValutaDef & "", MatchType.None) & "',"
            SQLString &= SezConto & ","
            SQLString &= Utility.Convert_BooleanToInt(UsaAnalitica) & ","
            SQLString &= Utility.Convert_BooleanToInt(Confidenziale) & ","
            SQLString &= TipoCosto & ","
            ' NrRiga is stored in RIGAFILE and Esito in ESITO, so each work row keeps its source
            ' line number and outcome text.
            SQLString &= NrRiga & ","

            SQLString &= "'" & Utility.ValidateString(Esito & "", MatchType.None) & "')"

            If DBdataTran Is Nothing Then
                mycmd = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                mycmd = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If

            ' Exactly one affected row counts as success; anything else throws. This overload
            ' never rolls back itself, so the owner of the transaction decides what happens to it.
            If mycmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_insert_tm_contige")
            End If

            Return True

        Catch ex As Exception

            ' Logs under the fixed user "PWNET" rather than Login.Utente, unlike the other methods
            ' in this file.
            Utility.LogRecord(ex, "PWNET")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Wrapper that clears tm_contige inside its own connection and transaction, rolling back if
    ''' the inner overload returns False.
    ''' </summary>
    Public Function EliminaRigheTempContiGe() As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRigheTempContiGe(DBdata, DBdataTran) Then
                Throw New Exception("er_EliminaRigheTempContiGe")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Fails early when Login.validLicense is false. Passes a Nothing selection to
    ''' Utility.DeleteRecord and treats only a negative result as failure, so a result of zero, for
    ''' example on an already empty table, still returns True.
    ''' </summary>
    Public Function EliminaRigheTempContiGe(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction) As Boolean
        Try

            If Not Login.validLicense Then Throw New Exception("er_validLicense")

            Dim Selezioni As Collections.Specialized.StringCollection = Nothing
            Dim r As Integer = Utility.DeleteRecord(DBData, DBDataTran, "tm_contige", Selezioni, True)

            If r < 0 Then Throw New Exception("er_EliminaRigheTempContiGe")


            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try
    End Function

#End Region

#Region "Indici di Bilancio"

    ''' <summary>
    ''' Maps the row at the enumerator's Current position, so the caller must already have called
    ''' MoveNext. INDICE, ANNO and CENTRODICOSTO go to the constructor, with a DBNull cost centre
    ''' passed as Nothing. VALORE01 to VALORE12 go to Valorizza in that order. Any error is logged
    ''' and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaSaldoAnnualeIndice(ByVal RigheDati As IEnumerator) As SaldoAnnualeIndice
        Try

            Dim myIndice As New SaldoAnnualeIndice(RigheDati.Current("INDICE"), RigheDati.Current("ANNO"), If(DBNull.Value.Equals(RigheDati.Current("CENTRODICOSTO")), Nothing, RigheDati.Current("CENTRODICOSTO").ToString))

            myIndice.Valorizza(RigheDati.Current("VALORE01"), RigheDati.Current("VALORE02"), RigheDati.Current("VALORE03"), RigheDati.Current("VALORE04"),
                               RigheDati.Current("VALORE05"), RigheDati.Current("VALORE06"), RigheDati.Current("VALORE07"), RigheDati.Current("VALORE08"),
                               RigheDati.Current("VALORE09"), RigheDati.Current("VALORE10"), RigheDati.Current("VALORE11"), RigheDati.Current("VALORE12"))

            Return myIndice

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and passes Nothing as the transaction to the full
    ''' overload. The list it returns is passed back as is.
    ''' </summary>
    Public Function RecuperaIndiciBilancio() As List(Of IndiceDiBilancio)
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim myreturn = RecuperaIndiciBilancio(DBdata, Nothing)
            DBdata.Close()

            Return myreturn

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller already opened and leaves it open afterwards.
    ''' </summary>
    Public Function RecuperaIndiciBilancio(ByRef DBData As Odbc.OdbcConnection) As List(Of IndiceDiBilancio)
        Try

            Return RecuperaIndiciBilancio(DBData, Nothing)

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reads every an_indicidibilancio row allowed by Utility.SQL_DittaStato into a DataTable and
    ''' maps each row. No rows give an empty list, while a query failure gives Nothing, so callers
    ''' can tell the two apart.
    ''' </summary>
    Public Function RecuperaIndiciBilancio(ByVal DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction) As List(Of IndiceDiBilancio)
        Try
            Dim SQLString As String = "SELECT * FROM an_indicidibilancio WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")

            Dim CMD As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Dim ADP As New Odbc.OdbcDataAdapter(CMD)
            Dim DT As New DataTable

            ADP.Fill(DT)


            ' The row enumerator starts before the first row, so MoveNext must run before Current
            ' is read; the loop condition does this.
            Dim saldi = DT.Rows.GetEnumerator

            Dim myList As New List(Of IndiceDiBilancio)
            Do While saldi.MoveNext
                ' If mapping a row fails, the helper returns Nothing and that Nothing is still
                ' added, so the list can hold null entries.
                myList.Add(RiempiStrutturaIndiceBilancio(saldi))
            Loop
            Return myList

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Same pattern as RecuperaIndiciBilancio: its own connection, no transaction, and the query
    ''' limited to one calculation type.
    ''' </summary>
    Public Function RecuperaIndiciBilancioDaTipoCalcolo(ByVal TipoCalcolo As TipoCalcoloIndice) As List(Of IndiceDiBilancio)
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim myreturn = RecuperaIndiciBilancioDaTipoCalcolo(DBdata, Nothing, TipoCalcolo)
            DBdata.Close()

            Return myreturn

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        Finally

            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()

        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction and does not close it.
    ''' </summary>
    Public Function RecuperaIndiciBilancioDaTipoCalcolo(ByRef DBData As Odbc.OdbcConnection, ByVal TipoCalcolo As TipoCalcoloIndice) As List(Of IndiceDiBilancio)
        Try

            Return RecuperaIndiciBilancioDaTipoCalcolo(DBData, Nothing, TipoCalcolo)

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    Public Function RecuperaIndiciBilancioDaTipoCalcolo(ByVal DBData As Odbc.OdbcConnection, ByVal DBDataTran As Odbc.OdbcTransaction, ByVal TipoCalcolo As TipoCalcoloIndice) As List(Of IndiceDiBilancio)
        Try
            Dim SQLString As String = "SELECT * FROM an_indicidibilancio WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' TipoCalcolo is an enum, so its numeric value is appended directly. For example, a
            ' member with value 2 gives " AND TIPOCALCOLO=2".
            SQLString &= " AND TIPOCALCOLO=" & TipoCalcolo

            Dim CMD As New Odbc.OdbcCommand(SQLString, DBData, DBDataTran)
            Dim ADP As New Odbc.OdbcDataAdapter(CMD)
            Dim DT As New DataTable

            ADP.Fill(DT)


            Dim saldi = DT.Rows.GetEnumerator

            Dim myList As New List(Of IndiceDiBilancio)
            Do While saldi.MoveNext
                ' Rows that fail to map are added as Nothing, just as in RecuperaIndiciBilancio.
                myList.Add(RiempiStrutturaIndiceBilancio(saldi))
            Loop
            Return myList

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Copies the columns of the current row into an IndiceDiBilancio, reading ValorzConto from
    ''' CALCOLAEXTRA and DataDaUtilizzare from DATADAUTIL. Any exception during mapping is logged
    ''' and gives Nothing.
    ''' </summary>
    Private Function RiempiStrutturaIndiceBilancio(ByVal RigheDati As IEnumerator) As IndiceDiBilancio
        Try

            ' VOCEDICOSTO and CENTRODICOSTO hold comma-separated codes that are split into lists
            ' with empty pieces dropped. "A,,B," gives A and B, and an empty column gives an empty
            ' list.
            Dim myService As New IndiceDiBilancio With {
                .Stato = RigheDati.Current("STATO"),
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .Formula = RigheDati.Current("FORMULA"),
                .Formato = RigheDati.Current("FORMATO"),
                .Modificabile = RigheDati.Current("MODIFICABILE"),
                .Spiegazione = RigheDati.Current("SPIEGAZIONE"),
                .CampoPer = RigheDati.Current("CAMPOPER"),
                .DescLunga = RigheDati.Current("DESCLUNGA"),
                .Negativo = RigheDati.Current("NEGATIVO"),
                .ValorzConto = RigheDati.Current("CALCOLAEXTRA"),
                .LivelloRiclassificato = RigheDati.Current("LIVELLORICLASSIFICATO"),
                .TipoCalcolo = RigheDati.Current("TIPOCALCOLO"),
                .SegnoRecord = RigheDati.Current("SEGNORECORD"),
                .SegnoRecordDest = RigheDati.Current("SEGNORECORDDEST"),
                .CausCont = RigheDati.Current("CAUSCONT"),
                .CausContDest = RigheDati.Current("CAUSCONTDEST"),
                .VoceDiCosto = (RigheDati.Current("VOCEDICOSTO").ToString & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList,
                .CentroDiCosto = (RigheDati.Current("CENTRODICOSTO").ToString & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList,
                .DataDaUtilizzare = RigheDati.Current("DATADAUTIL")
            }

            Return myService

        Catch Ex As Exception

            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing

        End Try
    End Function

#End Region

End Class
